''' <summary>
''' Reuses ForgotPasswordViewModel's required, e-mail-checked Email as its only field.
''' </summary>
Public Class ExternalLoginConfirmationViewModel
    Inherits ForgotPasswordViewModel
End Class
