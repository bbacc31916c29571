Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Security.Cookies
Imports Owin
Imports WebStubs

<Assembly: OwinStartup(GetType(Startup))>

Public Class Startup
    Public Sub Configuration(app As IAppBuilder)
        ' One context, user manager and sign-in manager per request.
        app.CreatePerOwinContext(AddressOf ApplicationDbContext.Create)
        ' Order matters: this factory reads the context created above, and the sign-in manager's
        ' factory reads this user manager.
        app.CreatePerOwinContext(Of ApplicationUserManager)(AddressOf ApplicationUserManager.Create)
        app.CreatePerOwinContext(Of ApplicationSignInManager)(AddressOf ApplicationSignInManager.Create)

        ' A 401 on an authorized page becomes a redirect to LoginPath under the application
        ' cookie.
        app.UseCookieAuthentication(New CookieAuthenticationOptions With {
            .AuthenticationType = DefaultAuthenticationTypes.ApplicationCookie,
            .LoginPath = New PathString("/Account/Login")})
        app.UseExternalSignInCookie(DefaultAuthenticationTypes.ExternalCookie)
        ' Holds the half-finished sign-in between the password step and the code step, for five
        ' minutes.
        app.UseTwoFactorSignInCookie(DefaultAuthenticationTypes.TwoFactorCookie, TimeSpan.FromMinutes(5))
        app.UseTwoFactorRememberBrowserCookie(DefaultAuthenticationTypes.TwoFactorRememberBrowserCookie)

        ' Must follow UseExternalSignInCookie, which sets the default sign-in type that this
        ' middleware reads when it is built.
        app.UseStandInAuthentication()
    End Sub
End Class
