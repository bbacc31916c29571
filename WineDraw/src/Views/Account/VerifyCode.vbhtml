@ModelType VerifyCodeViewModel
<h2>Verify</h2>
@Using Html.BeginForm("VerifyCode", "Account")
    @Html.AntiForgeryToken()
    @Html.ValidationSummary()
    @Html.HiddenFor(Function(m) m.Provider)
    @Html.HiddenFor(Function(m) m.ReturnUrl)
    @Html.HiddenFor(Function(m) m.RememberMe)
    @Html.LabelFor(Function(m) m.Code)
    @Html.TextBoxFor(Function(m) m.Code)
    @Html.CheckBoxFor(Function(m) m.RememberBrowser)
    @Html.LabelFor(Function(m) m.RememberBrowser)
    @<input type="submit" value="Submit" />
End Using
