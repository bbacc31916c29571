@ModelType ForgotPasswordViewModel
<h2>Forgot your password?</h2>
@Using Html.BeginForm()
    @Html.AntiForgeryToken()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<input type="submit" value="Submit" />
End Using
