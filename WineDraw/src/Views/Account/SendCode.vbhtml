@ModelType SendCodeViewModel
<h2>Send verification code</h2>
@Using Html.BeginForm("SendCode", "Account", New With {.ReturnUrl = Model.ReturnUrl})
    @Html.AntiForgeryToken()
    @Html.HiddenFor(Function(m) m.RememberMe)
    @Html.DropDownListFor(Function(m) m.SelectedProvider, Model.Providers)
    @<input type="submit" value="Submit" />
End Using
