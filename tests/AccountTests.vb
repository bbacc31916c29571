Imports System.Text.RegularExpressions
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Security.DataProtection
Imports Xunit

''' <summary>
''' Accounts, through the started site; tokens through the site's own user manager and controller.
''' </summary>
Public Class AccountTests
    Implements IDataProtectionProvider, IDataProtector

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test has a cookie-less browser and an unused
    ''' e-mail address.
    ''' </summary>
    Private ReadOnly browser As New Browser
    Private ReadOnly email As String = Guid.NewGuid().ToString("N") & "@example.com"

    Public Sub New()
        ' ASP.NET's start hook does not run here, so the utf8mb3 mapping is added before any MySQL
        ' use.
        WebStubs.MySqlCharSetCompat.Register()
    End Sub

    ' The tests' own data protection: the site's belongs to its host.
    Private Function Create(ParamArray purposes As String()) As IDataProtector Implements IDataProtectionProvider.Create
        Return Me
    End Function

    Private Function Protect(data As Byte()) As Byte() Implements IDataProtector.Protect
        ' Protect and Unprotect pass the bytes through unchanged, so a token generated by
        ' NewUserManager's manager validates in another manager built the same way.
        Return data
    End Function

    Private Function Unprotect(data As Byte()) As Byte() Implements IDataProtector.Unprotect
        Return data
    End Function

    Private Function NewUserManager() As ApplicationUserManager
        ' The fresh OwinContext holds only the ApplicationDbContext, the one entry
        ' ApplicationUserManager.Create reads from it.
        Dim context As New OwinContext
        context.Set(ApplicationDbContext.Create())
        Return ApplicationUserManager.Create(New IdentityFactoryOptions(Of ApplicationUserManager) With {.DataProtectionProvider = Me}, context)
    End Function

    Private Function ViewName(result As Task(Of ActionResult)) As String
        ' Blocks on the task; an empty ViewName means View was called without a name.
        Return DirectCast(result.Result, ViewResult).ViewName
    End Function

    <Fact>
    Public Sub RegisterSignsInAndRejectsInvalidOrTakenEmail()
        ' Registering signs the account in and redirects to the root, whose page then greets the
        ' user by e-mail.
        Assert.Equal("/", Browser.Location(browser.Register(email)))
        browser.GetPage("/")
        Assert.Contains("Hello " & email & "!", browser.Page)
        Dim other As New Browser
        other.Register(email)
        Assert.Contains("is already taken", other.Page)
        ' Each value breaks one RegisterViewModel rule: e-mail format, the six-character minimum
        ' and Compare. All three errors show on one page.
        other.Post("/Account/Register", "/Account/Register", "Email", "not-an-email", "Password", "short", "ConfirmPassword", "other")
        Assert.Contains("not a valid e-mail address", other.Page)
        Assert.Contains("at least 6 characters", other.Page)
        Assert.Contains("do not match", other.Page)
    End Sub

    <Fact>
    Public Sub LoginFollowsOnlyLocalReturnUrlAndRejectsWrongPassword()
        browser.Register(email)
        ' Registration leaves the browser signed in, so it logs off before each login.
        Assert.Equal("/", Browser.Location(browser.LogOff()))
        Assert.Equal("/Home/Teams", Browser.Location(browser.Login(email, "secret1", "/Home/Teams")))
        browser.LogOff()
        ' An absolute outside ReturnUrl is not followed; the login lands on the root instead.
        Assert.Equal("/", Browser.Location(browser.Login(email, "secret1", "http://example.com/")))
        browser.LogOff()
        browser.Login(email, "wrong1")
        Assert.Contains("Invalid login attempt.", browser.Page)
    End Sub

    <Fact>
    Public Sub ManageIndexShowsTheSignedInAccountAndSendsAnonymousToLogin()
        Assert.EndsWith("/Account/Login?ReturnUrl=%2FManage", Browser.Location(browser.GetPage("/Manage")))
        browser.Register(email)
        browser.GetPage("/Manage")
        Assert.Contains("<dt>Password</dt><dd>Set</dd>", browser.Page)
        Assert.Contains("<dt>Two-factor authentication</dt><dd>Disabled</dd>", browser.Page)
    End Sub

    <Fact>
    Public Sub TwoFactorSignInByEmailCodeAndLockoutAfterWrongCodes()
        browser.GetPage("/Account/SendCode?RememberMe=false")
        Assert.Contains("Error.", browser.Page)
        browser.Register(email)
        browser.LogOff()
        ' A separate manager on the same database confirms the e-mail and turns two-factor on.
        Dim manager = NewUserManager()
        Dim user = manager.FindByName(email)
        user.EmailConfirmed = True
        user.TwoFactorEnabled = True
        manager.Update(user)

        ' With two-factor on, the right password redirects to SendCode rather than to the
        ' ReturnUrl.
        Dim sendCode = Browser.Location(browser.Login(email, "secret1", "/Home/Rules"))
        Dim verify = Browser.Location(browser.Post(sendCode, "/Account/SendCode?ReturnUrl=%2FHome%2FRules", "SelectedProvider", "Email Code", "RememberMe", "false"))
        ' Posts one code from the VerifyCode page and carries ReturnUrl, so a right code lands on
        ' /Home/Rules.
        Dim verifyCode = Function(code As String) browser.Post(verify, "/Account/VerifyCode", "Provider", "Email Code", "ReturnUrl", "/Home/Rules", "RememberMe", "false", "Code", code, "RememberBrowser", "false")
        verifyCode("000000")
        Assert.Contains("Invalid code.", browser.Page)
        ' The lazy match takes the first code after this user's address in the mail log file that
        ' SMTP_LOG names.
        Dim mail = Regex.Match(IO.File.ReadAllText(Environment.GetEnvironmentVariable("SMTP_LOG")), "To: " & email & "'.*?security code is (\d+)", RegexOptions.Singleline)
        Assert.Equal("/Home/Rules", Browser.Location(verifyCode(mail.Groups(1).Value)))

        browser.LogOff()
        browser.Login(email, "secret1")
        browser.Post(sendCode, "/Account/SendCode", "SelectedProvider", "Email Code", "RememberMe", "false")
        ' Six wrong codes pass the limit of five failed attempts and lock the account.
        For i = 1 To 6
            verifyCode("000000")
        Next
        Assert.Contains("Locked out.", browser.Page)
        ' The lock holds for password logins too, for the five minutes the user manager sets.
        browser.Login(email, "secret1")
        Assert.Contains("Locked out.", browser.Page)
    End Sub

    <Fact>
    Public Sub ConfirmEmailAcceptsOnlyTheUsersToken()
        Dim manager = NewUserManager()
        Dim user As New ApplicationUser With {.UserName = email, .Email = email}
        manager.Create(user)
        Dim controller As New AccountController(manager, Nothing)
        ' A wrong token and a missing one both give the Error view; only a generated token
        ' confirms the address.
        Assert.Equal("Error", ViewName(controller.ConfirmEmail(user.Id, "bad")))
        Assert.Equal("Error", ViewName(controller.ConfirmEmail(user.Id, Nothing)))
        Assert.Equal("ConfirmEmail", ViewName(controller.ConfirmEmail(user.Id, manager.GenerateEmailConfirmationToken(user.Id))))
        Assert.True(manager.IsEmailConfirmed(user.Id))
    End Sub

    <Fact>
    Public Sub ForgotAndResetPassword()
        browser.Register(email)
        Dim manager = NewUserManager()
        Dim user = manager.FindByName(email)
        Dim controller As New AccountController(manager, Nothing)
        ' An unknown address and an unconfirmed one give the same confirmation view.
        Assert.Equal("ForgotPasswordConfirmation", ViewName(controller.ForgotPassword(New ForgotPasswordViewModel With {.Email = "nobody@example.com"})))
        Assert.Equal("ForgotPasswordConfirmation", ViewName(controller.ForgotPassword(New ForgotPasswordViewModel With {.Email = email})))
        manager.ConfirmEmail(user.Id, manager.GenerateEmailConfirmationToken(user.Id))
        ' Once the e-mail is confirmed, the action returns an unnamed view instead.
        Assert.Equal("", ViewName(controller.ForgotPassword(New ForgotPasswordViewModel With {.Email = email})))

        ' With no code the page shows an error; a given code comes back in the hidden Code field.
        browser.GetPage("/Account/ResetPassword")
        Assert.Contains("Error.", browser.Page)
        browser.GetPage("/Account/ResetPassword?code=abc")
        Assert.Contains("name=""Code"" type=""hidden"" value=""abc""", browser.Page)
        Dim model As New ResetPasswordViewModel With {.Email = "nobody@example.com", .Password = "newpass1", .ConfirmPassword = "newpass1", .Code = "bad"}
        ' An unknown e-mail still redirects to the confirmation, whatever the token.
        Assert.Equal("ResetPasswordConfirmation", DirectCast(controller.ResetPassword(model).Result, RedirectToRouteResult).RouteValues("action"))
        model.Email = email
        model.Code = manager.GeneratePasswordResetToken(user.Id)
        ' A generated token resets the password; a new browser then logs in with the new password.
        Assert.Equal("ResetPasswordConfirmation", DirectCast(controller.ResetPassword(model).Result, RedirectToRouteResult).RouteValues("action"))
        Assert.Equal("/", Browser.Location(New Browser().Login(email, "newpass1")))
        model.Code = "bad"
        Dim failed = DirectCast(controller.ResetPassword(model).Result, ViewResult)
        ' A bad token for a real user shows the form again, with Identity's message as a
        ' model-wide error.
        Assert.Contains("Invalid token.", failed.ViewData.ModelState("").Errors.Select(Function(e) e.ErrorMessage))
    End Sub

    ' Signs in through the stand-in provider from the Log in page; returns the callback's answer.
    Private Function ExternalSignIn(returnUrl As String) As Net.Http.HttpResponseMessage
        ' Posting provider StandIn challenges the external middleware, which redirects to its own
        ' sign-in page.
        Dim signInPage = Browser.Location(browser.Post("/Account/Login", "/Account/ExternalLogin?ReturnUrl=" & Uri.EscapeDataString(returnUrl), "provider", "StandIn"))
        ' Submitting the form signs in the external cookie and redirects to the challenge's return
        ' address, which is fetched next.
        Dim callback = Browser.Location(browser.Post(signInPage, signInPage, "email", email, "name", "Ex Ternal"))
        Return browser.GetPage(callback)
    End Function

    <Fact>
    Public Sub ExternalSignInCreatesTheAccountOnceThenSignsStraightIn()
        ' With no external cookie, the callback returns to Login, and the confirmation post
        ' reports a failure.
        Assert.EndsWith("/Account/Login", Browser.Location(browser.GetPage("/Account/ExternalLoginCallback")))
        browser.Post("/Account/Login", "/Account/ExternalLoginConfirmation", "Email", email)
        Assert.Contains("Unsuccessful login with service.", browser.Page)

        ExternalSignIn("/Home/Joke")
        ' There is no local account yet, so the confirmation form comes filled in with the
        ' provider's e-mail.
        Assert.Contains("value=""" & email & """", browser.Page)
        ' Confirming follows the ReturnUrl; a second confirmation while signed in goes to /Manage.
        Assert.Equal("/Home/Joke", Browser.Location(browser.Post("/Account/Login", "/Account/ExternalLoginConfirmation?ReturnUrl=%2FHome%2FJoke", "Email", email)))
        Assert.Equal("/Manage", Browser.Location(browser.Post("/", "/Account/ExternalLoginConfirmation", "Email", email)))
        browser.LogOff()
        ' Once the account exists, a later external sign-in goes straight to the return URL.
        Assert.Equal("/Home/Party", Browser.Location(ExternalSignIn("/Home/Party")))
    End Sub
End Class
