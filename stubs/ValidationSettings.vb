' Stand-in for System.Web.UI.ValidationSettings, which Mono's System.Web lacks. Mono's validators
' always write inline script, so the mode is only kept.
Namespace System.Web.UI
    Public Class ValidationSettings
        Public Shared Property UnobtrusiveValidationMode As UnobtrusiveValidationMode
    End Class
End Namespace
