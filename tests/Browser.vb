Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A visitor of the started site: keeps its cookies, follows no redirect by itself.
''' </summary>
Friend Class Browser
    ''' <summary>
    ''' Tests follow redirects themselves by reading the Location header; the handler's cookie
    ''' container keeps sign-in cookies between calls to the locally started site.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
    ''' <summary>
    ''' Body of the last response; every request overwrites it.
    ''' </summary>
    Public Page As String

    Public Function GetPage(url As String) As HttpResponseMessage
        Return Read(client.GetAsync(url).Result)
    End Function

    ' Opens formUrl, then posts name/value pairs to url with that page's anti-forgery token.
    Public Function Post(formUrl As String, url As String, ParamArray fields As String()) As HttpResponseMessage
        ' The GET fills Page with the form, and the cookie container keeps the anti-forgery cookie
        ' that must match the posted token.
        GetPage(formUrl)
        Dim values As New Dictionary(Of String, String) From {
            {"__RequestVerificationToken", Regex.Match(Page, "__RequestVerificationToken"" type=""hidden"" value=""([^""]+)").Groups(1).Value}}
        ' Fields come as name, value, name, value; a later duplicate name overwrites the earlier
        ' one.
        For i = 0 To fields.Length - 1 Step 2
            values(fields(i)) = fields(i + 1)
        Next
        Return Read(client.PostAsync(url, New FormUrlEncodedContent(values)).Result)
    End Function

    Private Function Read(response As HttpResponseMessage) As HttpResponseMessage
        Page = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    Public Shared Function Location(response As HttpResponseMessage) As String
        ' Throws NullReferenceException when a response has no Location header; OriginalString
        ' keeps relative paths as they were sent.
        Return response.Headers.Location.OriginalString
    End Function

    Public Function Register(email As String, Optional password As String = "secret1") As HttpResponseMessage
        Return Post("/Account/Register", "/Account/Register", "Email", email, "Password", password, "ConfirmPassword", password)
    End Function

    Public Function Login(email As String, password As String, Optional returnUrl As String = "") As HttpResponseMessage
        ' An empty returnUrl posts an empty ReturnUrl parameter.
        Return Post("/Account/Login", "/Account/Login?ReturnUrl=" & Uri.EscapeDataString(returnUrl), "Email", email, "Password", password, "RememberMe", "false")
    End Function

    Public Function LogOff() As HttpResponseMessage
        Return Post("/", "/Account/LogOff")
    End Function
End Class
