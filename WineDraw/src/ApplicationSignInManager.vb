Imports System.Security.Claims
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Security

Public Class ApplicationSignInManager
    Inherits SignInManager(Of ApplicationUser, String)

    Public Sub New(userManager As ApplicationUserManager, authenticationManager As IAuthenticationManager)
        MyBase.New(userManager, authenticationManager)
    End Sub

    ''' <summary>
    ''' Hands the cookie's ClaimsIdentity to the user's GenerateUserIdentityAsync, passing this
    ''' manager's UserManager.
    ''' </summary>
    Public Overrides Function CreateUserIdentityAsync(user As ApplicationUser) As Task(Of ClaimsIdentity)
        Return user.GenerateUserIdentityAsync(UserManager)
    End Function

    ''' <summary>
    ''' Runs once per request; GetUserManager finds that request's ApplicationUserManager only
    ''' because Startup registers that factory before this one.
    ''' </summary>
    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationSignInManager), context As IOwinContext) As ApplicationSignInManager
        Return New ApplicationSignInManager(context.GetUserManager(Of ApplicationUserManager)(), context.Authentication)
    End Function
End Class
