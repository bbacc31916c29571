' Runs the account flows for the site: password sign-in, sending and checking two-factor codes,
' registration, email confirmation, password reset, external-provider sign-in with account
' creation, and sign-out. Every action reaches the Identity user manager and sign-in manager
' through two properties, which return injected instances when the second constructor was used and
' otherwise look them up in the OWIN context. Two-factor sign-in runs Login or
' ExternalLoginCallback, then SendCode (GET lists the user's providers, POST sends a code), then
' VerifyCode, carrying ReturnUrl and RememberMe along as route values. External sign-in runs
' ExternalLogin, which issues a ChallengeResult, then ExternalLoginCallback and, for a new user,
' ExternalLoginConfirmation, which creates the user and links the login. The class-level Authorize
' attribute leaves LogOff as the only action that needs a signed-in user.
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security

<Authorize>
Public Class AccountController
    Inherits Controller

    ''' <summary>
    ''' Backing fields stay Nothing unless the second constructor sets them, and Dispose releases
    ''' only what is held here.
    ''' </summary>
    Private _signInManager As ApplicationSignInManager
    Private _userManager As ApplicationUserManager

    ''' <summary>
    ''' Leaves both fields Nothing, so the properties below resolve the managers from the OWIN
    ''' context on each read.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(appUserMan As ApplicationUserManager, signInMan As ApplicationSignInManager)
        UserManager = appUserMan
        SignInManager = signInMan
    End Sub

    Public Property SignInManager As ApplicationSignInManager
        Get
            ' If(a, b) returns the field when it is set; a manager found in the context is not
            ' stored, so it is looked up again on every read and never disposed by this
            ' controller.
            Return If(_signInManager, HttpContext.GetOwinContext().Get(Of ApplicationSignInManager)())
        End Get
        Private Set
            _signInManager = Value
        End Set
    End Property

    Public Property UserManager As ApplicationUserManager
        Get
            Return If(_userManager, HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)())
        End Get
        Private Set
            _userManager = Value
        End Set
    End Property

    '
    ' GET: /Account/Login
    <AllowAnonymous>
    Function Login(returnUrl As String) As ActionResult
        ' The view gets the return URL here so the login form can post it back to the POST action.
        ViewBag.ReturnUrl = returnUrl
        Return View()
    End Function

    '
    ' POST: /Account/Login
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function Login(model As LoginViewModel, returnUrl As String) As Task(Of ActionResult)
        If ModelState.IsValid = False Then
            Return View(model)
        End If

        ' This doesn't count login failures towards account lockout
        ' To enable password failures to trigger account lockout, change to shouldLockout := True
        Dim result = Await SignInManager.PasswordSignInAsync(model.Email, model.Password, model.RememberMe, shouldLockout:=False)

        Select Case result
            Case SignInStatus.Success
                Return RedirectToLocal(returnUrl)
            Case SignInStatus.LockedOut
                Return View("Lockout")
            Case SignInStatus.RequiresVerification
                ' The password was right but a second factor is needed; ReturnUrl and RememberMe
                ' go to SendCode, which passes them on to VerifyCode.
                Return RedirectToAction("SendCode", New With {.ReturnUrl = returnUrl, .RememberMe = model.RememberMe})
            Case Else
                ' The empty key makes this a model-level error rather than one tied to a field;
                ' Failure and any other status land here.
                ModelState.AddModelError("", "Invalid login attempt.")
                Return View(model)
        End Select
    End Function

    '
    ' GET: /Account/VerifyCode
    <AllowAnonymous>
    Async Function VerifyCode(provider As String, returnUrl As String, rememberMe As Boolean) As Task(Of ActionResult)
        ' Require that the user has already logged in via username/password or external login
        If Await SignInManager.HasBeenVerifiedAsync() = False Then
            ' Reached when no earlier step left a pending two-factor user.
            Return View("Error")
        End If
        ' The GET only copies the query values into the model; the code itself is entered on the
        ' form.
        Return View(New VerifyCodeViewModel With {.Provider = provider, .ReturnUrl = returnUrl, .RememberMe = rememberMe})
    End Function

    '
    ' POST: /Account/VerifyCode
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function VerifyCode(model As VerifyCodeViewModel) As Task(Of ActionResult)
        If ModelState.IsValid = False Then
            Return View(model)
        End If

        ' The following code protects for brute force attacks against the two factor codes.
        ' If a user enters incorrect codes for a specified amount of time then the user account
        ' will be locked out for a specified amount of time.
        ' You can configure the account lockout settings in ApplicationUserManager.Create
        Dim result = Await SignInManager.TwoFactorSignInAsync(model.Provider, model.Code, isPersistent:=model.RememberMe, rememberBrowser:=model.RememberBrowser)
        ' RequiresVerification has no case here, so it falls to the Else branch with the Failure
        ' status.
        Select Case result
            Case SignInStatus.Success
                Return RedirectToLocal(model.ReturnUrl)
            Case SignInStatus.LockedOut
                Return View("Lockout")
            Case Else
                ModelState.AddModelError("", "Invalid code.")
                Return View(model)
        End Select
    End Function

    '
    ' GET: /Account/Register
    <AllowAnonymous>
    Function Register() As ActionResult
        Return View()
    End Function

    '
    ' POST: /Account/Register
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function Register(model As RegisterViewModel) As Task(Of ActionResult)
        If ModelState.IsValid = False Then
            Return View(model)
        End If
        ' The email doubles as the user name, which is why ResetPassword and ForgotPassword find
        ' users with FindByNameAsync(model.Email).
        Dim user = New ApplicationUser() With {.UserName = model.Email, .Email = model.Email}
        Dim result = Await UserManager.CreateAsync(user, model.Password)
        If result.Succeeded Then
            ' Signs the new user in at once with a session cookie; no email confirmation is asked
            ' for first.
            Await SignInManager.SignInAsync(user, isPersistent:=False, rememberBrowser:=False)
            Return RedirectToAction("Index", "Home")
        End If
        AddErrors(result)
        Return View(model)
    End Function

    '
    ' GET: /Account/ConfirmEmail
    <AllowAnonymous>
    Async Function ConfirmEmail(userId As String, code As String) As Task(Of ActionResult)
        ' A missing user id or code goes straight to the Error view without calling the manager.
        If userId Is Nothing OrElse code Is Nothing Then
            Return View("Error")
        End If
        Dim result = Await UserManager.ConfirmEmailAsync(userId, code)
        Return View(If(result.Succeeded, "ConfirmEmail", "Error"))
    End Function

    '
    ' GET: /Account/ForgotPassword
    <AllowAnonymous>
    Function ForgotPassword() As ActionResult
        Return View()
    End Function

    '
    ' POST: /Account/ForgotPassword
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function ForgotPassword(model As ForgotPasswordViewModel) As Task(Of ActionResult)
        If ModelState.IsValid Then
            Dim user = Await UserManager.FindByNameAsync(model.Email)
            If user Is Nothing OrElse Not(Await UserManager.IsEmailConfirmedAsync(user.Id)) Then
                Return View("ForgotPasswordConfirmation")
            End If
        End If

        ' If we got this far, something failed, redisplay form
        Return View(model)
    End Function

    '
    ' GET: /Account/ForgotPasswordConfirmation
    <AllowAnonymous>
    Function ForgotPasswordConfirmation() As ActionResult
        Return View()
    End Function

    '
    ' GET: /Account/ResetPassword
    <AllowAnonymous>
    Function ResetPassword(code As String) As ActionResult
        ' Only checks that a code is present; whether it is valid is decided later by
        ' ResetPasswordAsync in the POST.
        Return If(code Is Nothing, View("Error"), View())
    End Function

    '
    ' POST: /Account/ResetPassword
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function ResetPassword(model As ResetPasswordViewModel) As Task(Of ActionResult)
        If ModelState.IsValid = False Then
            Return View(model)
        End If
        Dim user = Await UserManager.FindByNameAsync(model.Email)
        ' An unknown email gets the same redirect as a successful reset, so the response is the
        ' same whether or not the account exists.
        If user Is Nothing Then
            Return RedirectToAction("ResetPasswordConfirmation", "Account")
        End If
        ' The manager checks the reset token against this user's id before changing the password.
        Dim result = Await UserManager.ResetPasswordAsync(user.Id, model.Code, model.Password)
        If result.Succeeded Then
            Return RedirectToAction("ResetPasswordConfirmation", "Account")
        End If
        AddErrors(result)
        Return View()
    End Function

    '
    ' GET: /Account/ResetPasswordConfirmation
    <AllowAnonymous>
    Function ResetPasswordConfirmation() As ActionResult
        Return View()
    End Function

    '
    ' POST: /Account/ExternalLogin
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Function ExternalLogin(provider As String, returnUrl As String) As ActionResult
        ' Request a redirect to the external login provider
        Return New ChallengeResult(provider, Url.Action("ExternalLoginCallback", "Account", New With {.ReturnUrl = returnUrl}))
    End Function

    '
    ' GET: /Account/SendCode
    <AllowAnonymous>
    Async Function SendCode(returnUrl As String, rememberMe As Boolean) As Task(Of ActionResult)
        ' Nothing when no password or external sign-in has left a pending two-factor user.
        Dim userId = Await SignInManager.GetVerifiedUserIdAsync()
        If userId Is Nothing Then
            Return View("Error")
        End If
        Dim userFactors = Await UserManager.GetValidTwoFactorProvidersAsync(userId)
        ' Each provider name becomes both the text and the value of a list item, so the posted
        ' SelectedProvider is the name itself.
        Dim factorOptions = userFactors.Select(Function(purpose) New SelectListItem With {.Text = purpose, .Value = purpose}).ToList()
        Return View(New SendCodeViewModel With {.Providers = factorOptions, .ReturnUrl = returnUrl, .RememberMe = rememberMe})
    End Function

    '
    ' POST: /Account/SendCode
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function SendCode(model As SendCodeViewModel) As Task(Of ActionResult)
        If ModelState.IsValid = False Then
            Return View()
        End If

        ' Generate the token and send it
        If Await SignInManager.SendTwoFactorCodeAsync(model.SelectedProvider) = False Then
            Return View("Error")
        End If

        ' The chosen provider name is carried along so VerifyCode can pass it to
        ' TwoFactorSignInAsync with the code.
        Return RedirectToAction("VerifyCode", New With {.Provider = model.SelectedProvider, .ReturnUrl = model.ReturnUrl, .RememberMe = model.RememberMe})
    End Function

    '
    ' GET: /Account/ExternalLoginCallback
    <AllowAnonymous>
    Async Function ExternalLoginCallback(returnUrl As String) As Task(Of ActionResult)
        ' Nothing when there is no external sign-in info to read, for example when this URL is
        ' opened directly; the user is then sent back to Login.
        Dim loginInfo = Await AuthenticationManager.GetExternalLoginInfoAsync()
        If loginInfo Is Nothing Then
            Return RedirectToAction("Login")
        End If

        ' Sign in the user with this external login provider if the user already has a login
        Dim result = Await SignInManager.ExternalSignInAsync(loginInfo, isPersistent:=False)
        Select Case result
            Case SignInStatus.Success
                Return RedirectToLocal(returnUrl)
            Case SignInStatus.LockedOut
                Return View("Lockout")
            Case SignInStatus.RequiresVerification
                ' RememberMe is False because the external sign-in above is not persistent.
                Return RedirectToAction("SendCode", New With {.ReturnUrl = returnUrl, .RememberMe = False})
            Case Else
                ' If the user does not have an account, then prompt the user to create an account
                ViewBag.ReturnUrl = returnUrl
                ' The provider name and return URL go to the confirmation view, and the return URL
                ' comes back as the POST's returnUrl.
                ViewBag.LoginProvider = loginInfo.Login.LoginProvider
                Return View("ExternalLoginConfirmation", New ExternalLoginConfirmationViewModel With {.Email = loginInfo.Email})
        End Select
    End Function

    '
    ' POST: /Account/ExternalLoginConfirmation
    <HttpPost>
    <AllowAnonymous>
    <ValidateAntiForgeryToken>
    Async Function ExternalLoginConfirmation(model As ExternalLoginConfirmationViewModel, returnUrl As String) As Task(Of ActionResult)
        ' A user who is already signed in goes to the Manage page instead of creating a second
        ' account.
        If User.Identity.IsAuthenticated Then
            Return RedirectToAction("Index", "Manage")
        End If

        If ModelState.IsValid Then
            ' Get the information about the user from the external login provider
            Dim info = Await AuthenticationManager.GetExternalLoginInfoAsync()
            If info Is Nothing Then
                Return View("ExternalLoginFailure")
            End If
            Dim user = New ApplicationUser() With {.UserName = model.Email, .Email = model.Email}
            ' The user is created with no password, so this account can only sign in through the
            ' linked external login.
            Dim result = Await UserManager.CreateAsync(user)
            If result.Succeeded Then
                ' Reusing result means AddErrors below reports whichever step failed, creation or
                ' linking.
                result = Await UserManager.AddLoginAsync(user.Id, info.Login)
                If result.Succeeded Then
                    Await SignInManager.SignInAsync(user, isPersistent:=False, rememberBrowser:=False)
                    Return RedirectToLocal(returnUrl)
                End If
            End If
            AddErrors(result)
        End If

        ' Set again so the redisplayed form keeps the return URL after a validation or Identity
        ' error.
        ViewBag.ReturnUrl = returnUrl
        Return View(model)
    End Function

    '
    ' POST: /Account/LogOff
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function LogOff() As ActionResult
        AuthenticationManager.SignOut()
        Return RedirectToAction("Index", "Home")
    End Function

    '
    ' GET: /Account/ExternalLoginFailure
    <AllowAnonymous>
    Function ExternalLoginFailure() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Disposes only the managers held in the fields and sets them to Nothing, so a second call
    ''' does not dispose them again.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _userManager IsNot Nothing Then
                _userManager.Dispose()
                _userManager = Nothing
            End If

            If _signInManager IsNot Nothing Then
                _signInManager.Dispose()
                _signInManager = Nothing
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

#Region "Helpers"
    ' Used for XSRF protection when adding external logins
    Private Const XsrfKey As String = "XsrfId"

    ''' <summary>
    ''' Read fresh from the current request's OWIN context on every use.
    ''' </summary>
    Private ReadOnly Property AuthenticationManager() As IAuthenticationManager
        Get
            Return HttpContext.GetOwinContext().Authentication
        End Get
    End Property

    ''' <summary>
    ''' Each Identity error string is added under the empty key, so the view lists them as
    ''' model-level errors.
    ''' </summary>
    Private Sub AddErrors(result As IdentityResult)
        For Each errorMessage In result.Errors
            ModelState.AddModelError("", errorMessage)
        Next
    End Sub

    Private Function RedirectToLocal(returnUrl As String) As ActionResult
        ' A relative path such as /Home/Index passes; an empty value or an absolute URL to another
        ' host fails and falls back to Home/Index.
        If Url.IsLocalUrl(returnUrl) Then
            Return Redirect(returnUrl)
        End If
        Return RedirectToAction("Index", "Home")
    End Function

    ''' <summary>
    ''' Overrides ExecuteResult so that, instead of writing a plain 401 itself, it asks the OWIN
    ''' authentication manager to challenge the named provider with the given redirect.
    ''' </summary>
    Friend Class ChallengeResult
        Inherits HttpUnauthorizedResult
        Public Sub New(provider As String, redirectUri As String)
            ' Delegates with userId Nothing, which means no XSRF entry is added; ExternalLogin
            ' uses this form.
            Me.New(provider, redirectUri, Nothing)
        End Sub

        Public Sub New(provider As String, redirectUri As String, userId As String)
            LoginProvider = provider
            Me.RedirectUri = redirectUri
            Me.UserId = userId
        End Sub

        Public Property LoginProvider As String

        Public Property RedirectUri As String

        Public Property UserId As String

        Public Overrides Sub ExecuteResult(context As ControllerContext)
            Dim properties = New AuthenticationProperties() With {.RedirectUri = RedirectUri}
            ' The user id is stored under XsrfKey only when one was given, so it can be checked
            ' when the provider sends the user back.
            If UserId IsNot Nothing Then
                properties.Dictionary(XsrfKey) = UserId
            End If
            ' The OWIN authentication manager handles the challenge for LoginProvider, and
            ' RedirectUri in the properties is where the flow returns afterwards, here
            ' ExternalLoginCallback.
            context.HttpContext.GetOwinContext().Authentication.Challenge(properties, LoginProvider)
        End Sub
    End Class
#End Region
End Class
