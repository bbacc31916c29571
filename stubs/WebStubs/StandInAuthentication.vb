' Stand-in for an external sign-in service, which is not rebuilt here: an OWIN authentication
' middleware that answers a challenge with a page of its own, where a person types the e-mail and
' name to sign in with, then signs that identity in with the external sign-in cookie and returns
' to the challenge's RedirectUri.
Imports System.Runtime.CompilerServices
Imports System.Security.Claims
Imports System.Threading.Tasks
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.DataHandler
Imports Microsoft.Owin.Security.DataProtection
Imports Microsoft.Owin.Security.Infrastructure
Imports Owin

Public Class StandInAuthenticationOptions
    Inherits AuthenticationOptions

    Public Property SignInAsAuthenticationType As String
    Public Property StateDataFormat As ISecureDataFormat(Of AuthenticationProperties)

    Public Sub New()
        MyBase.New("StandIn")
        Description.Caption = "Stand-in sign-in"
        AuthenticationMode = AuthenticationMode.Passive
    End Sub
End Class

Public Class StandInAuthenticationMiddleware
    Inherits AuthenticationMiddleware(Of StandInAuthenticationOptions)

    Public Sub New(nextMiddleware As OwinMiddleware, app As IAppBuilder, options As StandInAuthenticationOptions)
        MyBase.New(nextMiddleware, options)
        options.SignInAsAuthenticationType = app.GetDefaultSignInAsAuthenticationType()
        options.StateDataFormat = New PropertiesDataFormat(app.CreateDataProtector(GetType(StandInAuthenticationMiddleware).FullName))
    End Sub

    Protected Overrides Function CreateHandler() As AuthenticationHandler(Of StandInAuthenticationOptions)
        Return New StandInAuthenticationHandler()
    End Function
End Class

Friend Class StandInAuthenticationHandler
    Inherits AuthenticationHandler(Of StandInAuthenticationOptions)

    Private Const SignInPath As String = "/signin-standin"

    ''' <summary>
    ''' Always yields no ticket, unlike Katana's Google or Microsoft account handlers, which build
    ''' the ticket here from the provider's callback; this stub signs in from InvokeAsync instead.
    ''' </summary>
    Protected Overrides Function AuthenticateCoreAsync() As Task(Of AuthenticationTicket)
        Return Task.FromResult(Of AuthenticationTicket)(Nothing)
    End Function

    Protected Overrides Function ApplyResponseChallengeAsync() As Task
        Dim challenge = Helper.LookupChallenge(Options.AuthenticationType, Options.AuthenticationMode)
        If Response.StatusCode = 401 AndAlso challenge IsNot Nothing Then
            ' Unlike Katana's OAuth handlers, no correlation cookie is set here or checked on
            ' return; only the protected state carries the challenge properties.
            Response.Redirect(Request.PathBase.Value & SignInPath & "?state=" & Uri.EscapeDataString(Options.StateDataFormat.Protect(challenge.Properties)))
        End If
        Return Task.FromResult(0)
    End Function

    Public Overrides Async Function InvokeAsync() As Task(Of Boolean)
        If Request.Path.Value <> SignInPath Then Return False
        Dim properties = Options.StateDataFormat.Unprotect(Request.Query("state"))
        Dim form = Await Request.ReadFormAsync()
        If properties Is Nothing Then
            Response.StatusCode = 400
        ElseIf String.IsNullOrEmpty(form("email")) Then
            Response.ContentType = "text/html"
            Response.Write("<form method=""post""><p>E-mail <input name=""email""></p><p>Name <input name=""name""></p><input type=""submit"" value=""Sign in""></form>")
        Else
            Dim identity As New ClaimsIdentity(Options.SignInAsAuthenticationType)
            identity.AddClaim(New Claim(ClaimTypes.NameIdentifier, form("email"), ClaimValueTypes.String, Options.AuthenticationType))
            identity.AddClaim(New Claim(ClaimTypes.Name, If(form("name"), ""), ClaimValueTypes.String, Options.AuthenticationType))
            identity.AddClaim(New Claim(ClaimTypes.Email, form("email"), ClaimValueTypes.String, Options.AuthenticationType))
            Context.Authentication.SignIn(properties, identity)
            Response.Redirect(properties.RedirectUri)
        End If
        Return True
    End Function
End Class

Public Module StandInAuthenticationExtensions
    <Extension>
    Public Function UseStandInAuthentication(app As IAppBuilder) As IAppBuilder
        Return app.Use(GetType(StandInAuthenticationMiddleware), app, New StandInAuthenticationOptions())
    End Function
End Module
