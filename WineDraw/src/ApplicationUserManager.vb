Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin

Public Class ApplicationUserManager
    Inherits UserManager(Of ApplicationUser)

    Public Sub New(store As IUserStore(Of ApplicationUser))
        MyBase.New(store)
    End Sub

    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationUserManager), context As IOwinContext) As ApplicationUserManager
        ' The store uses the ApplicationDbContext already set in this OWIN context, so that
        ' context must be created first.
        Dim manager = New ApplicationUserManager(New UserStore(Of ApplicationUser)(context.Get(Of ApplicationDbContext)()))
        ' The user name is the e-mail, so it may hold any character an e-mail has.
        manager.UserValidator = New UserValidator(Of ApplicationUser)(manager) With {
            .AllowOnlyAlphanumericUserNames = False,
            .RequireUniqueEmail = True}
        ' Applies to every new user: five failed attempts lock the account for five minutes.
        manager.UserLockoutEnabledByDefault = True
        manager.DefaultAccountLockoutTimeSpan = TimeSpan.FromMinutes(5)
        manager.MaxFailedAccessAttemptsBeforeLockout = 5
        ' A two-factor post must name "Email Code" as SelectedProvider to reach this provider; {0}
        ' takes the generated code.
        manager.RegisterTwoFactorProvider("Email Code", New EmailTokenProvider(Of ApplicationUser) With {
            .Subject = "Security Code",
            .BodyFormat = "Your security code is {0}"})
        manager.EmailService = New EmailService()
        ' Confirmation and reset tokens go through the options' data protection provider, which
        ' the tests replace with their own.
        manager.UserTokenProvider = New DataProtectorTokenProvider(Of ApplicationUser)(options.DataProtectionProvider.Create("ASP.NET Identity"))
        Return manager
    End Function
End Class
