''' <summary>
''' The register form's fields, and the reset token in Code.
''' </summary>
Public Class ResetPasswordViewModel
    Inherits RegisterViewModel

    <System.Web.Mvc.HiddenInput(DisplayValue:=False)>
    Public Property Code As String
End Class
