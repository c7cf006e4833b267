''' <summary>
''' Integration tests that send real HTTP requests to a site on local HTTP and HTTPS ports and check
''' its headers and page text. Every request goes through one shared client that keeps no cookies
''' and accepts any server certificate. Tests therefore pass session cookies by hand through Fetch.
''' Text and Header read the body or one header value from the same request path.
''' </summary>
Public Class SiteTests
    Private Const Http = "http://127.0.0.1:8080/", Https = "https://127.0.0.1:8443/", Page = "session.aspx"
    Private Shared ReadOnly Client As New HttpClient(New HttpClientHandler With {
        .UseCookies = False, .ServerCertificateCustomValidationCallback = Function() True})

    Private Shared Function Fetch(url As String, Optional cookie As String = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        If cookie IsNot Nothing Then request.Headers.Add("Cookie", cookie)
        Return Client.SendAsync(request).Result
    End Function

    Private Shared Function Text(url As String, Optional cookie As String = Nothing) As String
        Return Fetch(url, cookie).Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Header(url As String, name As String, Optional cookie As String = Nothing) As String
        Dim values As IEnumerable(Of String) = Nothing
        Fetch(url, cookie).Headers.TryGetValues(name, values)
        ' Returns Nothing when the header is absent; Single throws if the header appears more than
        ' once.
        Return values?.Single()
    End Function

    <Fact>
    Public Sub HstsOnlyOverHttps()
        Assert.Equal("max-age=31536000", Header(Https & Page, "Strict-Transport-Security"))
        Assert.Null(Header(Http & Page, "Strict-Transport-Security"))
    End Sub

    <Fact>
    Public Sub SessionCookieSecuredOverHttpsWhenSent()
        Const cookie = "ASP.NET_SessionId=abc"
        Assert.EndsWith("; path=/; secure; HttpOnly", Header(Https & Page, "Set-Cookie", cookie))
        ' With no cookie sent, the HTTPS Set-Cookie must lack the secure flag.
        Assert.DoesNotContain("secure", Header(Https & Page, "Set-Cookie"))
        Assert.DoesNotContain("secure", Header(Http & Page, "Set-Cookie", cookie))
    End Sub

    <Fact>
    Public Sub SessionEndRemovesOnlyThatUser()
        ' Names built from fresh GUIDs keep these users apart from any left by other runs.
        Dim leaving = "u" & Guid.NewGuid().ToString("N"), staying = "u" & Guid.NewGuid().ToString("N")
        ' Keeps only the name=value pair before the first semicolon, so it can be sent back as a
        ' Cookie header.
        Dim cookie = Header(Http & Page & "?login=" & leaving, "Set-Cookie").Split(";"c)(0)
        Text(Http & Page & "?login=" & staying)
        Text(Http & Page & "?logout=1", cookie)
        ' The page body holds "|"-separated sections; the first is a comma-separated list.
        Dim lists = Text(Http & Page).Split("|"c)
        Assert.Contains(staying, lists(0).Split(","c))
        Assert.Contains(staying, lists(1))
        Assert.DoesNotContain(leaving, lists(0) & lists(1))
    End Sub

    <Fact>
    Public Sub ErrorsAreRecordedAndOnlyNotFoundTransferred()
        Assert.Contains("Page not found", Text(Http & "missing.aspx"))
        ' The third section is expected to name the missing path just requested.
        Assert.Contains("'/missing.aspx'", Text(Http & Page).Split("|"c)(2))
        Dim forbidden = Fetch(Http & "Global.asax.vb")
        Assert.Equal(403, CInt(forbidden.StatusCode))
        Assert.DoesNotContain("Page not found", forbidden.Content.ReadAsStringAsync().Result)
        ' After the 403, the third section is expected to start with the not-served message
        ' instead.
        Assert.StartsWith("This type of page is not served.", Text(Http & Page).Split("|"c)(2))
    End Sub
End Class
