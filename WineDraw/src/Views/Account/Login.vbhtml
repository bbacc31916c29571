@ModelType LoginViewModel
@Code
    ' Both forms carry one token: on Mono a cookie token set while rendering is not read back
    ' by the next AntiForgeryToken call, which would make a second one.
    ViewData("Token") = Html.AntiForgeryToken()
End Code
<h2>Log in</h2>
@Using Html.BeginForm()
    @ViewData("Token")
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<input type="submit" value="Submit" />
End Using
<p>@Html.ActionLink("Register as a new user", "Register") | @Html.ActionLink("Forgot your password?", "ForgotPassword")</p>
@Html.Partial("_ExternalLoginsListPartial", New ExternalLoginListViewModel With {.ReturnUrl = ViewBag.ReturnUrl})
