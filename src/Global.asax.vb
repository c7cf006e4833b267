' Handles application-wide events: each HTTPS request gets a Strict-Transport-Security header, and
' startup creates two shared string lists in application state. Unhandled errors are recorded in
' application state, and 404s are transferred to a not-found page. On a secure session start, an
' existing session cookie is reissued with HttpOnly and Secure set, and on session end that
' session's user ID is removed from both shared lists under the application lock.
Imports System.Web.Routing
Imports System.Web
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web.SessionState


Namespace ASP
Public Class global_asax
    Inherits HttpApplication

    Public Sub Application_BeginRequest()
        Select Case Request.Url.Scheme
            Case "https"
                ' 31536000 seconds is 365 days, so browsers keep using HTTPS for a year after each
                ' response.
                Response.AddHeader("Strict-Transport-Security", "max-age=31536000")
        End Select
    End Sub

    Sub Application_Start(sender As Object, e As EventArgs)
        ' Fires when the application is started
        Application("ActiveUsers") = New List(Of String)
        ' Both lists live for the whole application and are shared by every session; Session_End
        ' prunes them.
        Application("LastActiveSessionTime") = New List(Of String)
        ValidationSettings.UnobtrusiveValidationMode = UnobtrusiveValidationMode.None

    End Sub

    Sub Application_End(sender As Object, e As EventArgs)
        ' Fires when the application is shut down
    End Sub

    Sub Application_Error(sender As Object, e As EventArgs)
        Dim lastError As Exception = Server.GetLastError
        ' Application state is shared, so each error overwrites the previous one's details for all
        ' users.
        Application("TheException") = lastError
        Application("ErrorCode") = lastError.Message.ToString
        Application("stacktrace") = lastError.StackTrace.ToString
        If TypeOf (lastError) Is HttpException AndAlso CType(lastError, HttpException).GetHttpCode() = 404 Then
            ' False discards the failed request's form and query string values.
            Server.Transfer("/error/pagenotfound.aspx", False)
            Exit Sub
        End If

    End Sub

    Sub Session_Start(sender As Object, e As EventArgs)
        ' Fires when the session is started
        If HttpContext.Current.Request.IsSecureConnection Then
            Dim SessionStateSection As System.Web.Configuration.SessionStateSection =
           CType(System.Configuration.ConfigurationManager.GetSection("system.web/sessionState"),
           System.Web.Configuration.SessionStateSection)
            Dim strSessionCookieName As String = SessionStateSection.CookieName
            ' Only a request that already carries the session cookie has it reissued.
            If Request.Cookies(strSessionCookieName) IsNot Nothing Then
                Response.Cookies(strSessionCookieName).Value = Session.SessionID
                Response.Cookies(strSessionCookieName).HttpOnly = True
                Response.Cookies(strSessionCookieName).Secure = True
                Response.Cookies(strSessionCookieName).Path = "/"
            End If
        End If

    End Sub

    Sub Session_End(sender As Object, e As EventArgs)
        ' Fires when the session ends
        Application.Lock()
        If Session("UserID") IsNot Nothing Then
            ' Remove drops only the first matching ID.
            CType(Application("ActiveUsers"), List(Of String)).Remove(CStr(Session("UserID")))
            Dim lastActiveSessionTimes As List(Of String) = CType(Application("LastActiveSessionTime"), List(Of String))
            ' Matching is by substring, so every entry whose text contains the ID is dropped.
            lastActiveSessionTimes.RemoveAll(Function(x) x.Contains(CStr(Session("UserID"))))


        End If
        Application.UnLock()
    End Sub

End Class

End Namespace
