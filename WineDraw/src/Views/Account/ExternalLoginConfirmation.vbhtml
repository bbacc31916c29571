@ModelType ExternalLoginConfirmationViewModel
<h2>Associate your @ViewBag.LoginProvider account</h2>
@Using Html.BeginForm("ExternalLoginConfirmation", "Account", New With {.ReturnUrl = ViewBag.ReturnUrl})
    @Html.AntiForgeryToken()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<input type="submit" value="Register" />
End Using
