Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security

''' <summary>
''' Anonymous requests get a 401, which the cookie middleware turns into a redirect to
''' /Account/Login with the path as ReturnUrl.
''' </summary>
<Authorize>
Public Class ManageController
    Inherits Controller

    '
    ' GET: /Manage/Index
    Async Function Index() As Task(Of ActionResult)
        ' The per-request manager that Startup's CreatePerOwinContext stores.
        Dim userManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
        Dim userId = User.Identity.GetUserId()
        ' Each await queries the store in turn for the same user id; BrowserRemembered reads the
        ' two-factor remember-browser cookie.
        Return View(New IndexViewModel With {
            .HasPassword = Await userManager.HasPasswordAsync(userId),
            .PhoneNumber = Await userManager.GetPhoneNumberAsync(userId),
            .TwoFactor = Await userManager.GetTwoFactorEnabledAsync(userId),
            .Logins = Await userManager.GetLoginsAsync(userId),
            .BrowserRemembered = Await HttpContext.GetOwinContext().Authentication.TwoFactorBrowserRememberedAsync(userId)})
    End Function
End Class
