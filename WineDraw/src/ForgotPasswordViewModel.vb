Imports System.ComponentModel.DataAnnotations

Public Class ForgotPasswordViewModel
    ''' <summary>
    ''' ExternalLoginConfirmationViewModel inherits this single field and its checks.
    ''' </summary>
    <Required>
    <EmailAddress>
    <Display(Name:="Email")>
    Public Property Email As String
End Class
