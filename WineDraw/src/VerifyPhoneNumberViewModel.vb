' Form model pairing a code with a phone number; both are required and the number must pass
' phone-format validation.
Imports System.ComponentModel.DataAnnotations

Public Class VerifyPhoneNumberViewModel
    <Required>
    <Display(Name:="Code")>
    Public Property Code As String

    <Required>
    <Phone>
    <Display(Name:="Phone Number")>
    Public Property PhoneNumber As String
End Class
