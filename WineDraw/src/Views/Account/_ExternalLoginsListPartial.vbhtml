@ModelType ExternalLoginListViewModel
@For Each p As AuthenticationDescription In Context.GetOwinContext().Authentication.GetExternalAuthenticationTypes()
    @Using Html.BeginForm("ExternalLogin", "Account", New With {.ReturnUrl = Model.ReturnUrl})
        @(If(ViewData("Token"), Html.AntiForgeryToken()))
        @<button type="submit" name="provider" value="@p.AuthenticationType">@p.Caption</button>
    End Using
Next
