' Form model for submitting a verification code; model validation fails unless Provider and Code
' are non-empty, while the other fields are optional.
Imports System.ComponentModel.DataAnnotations

Public Class VerifyCodeViewModel
    <Required>
    Public Property Provider As String

    <Required>
    <Display(Name:="Code")>
    Public Property Code As String
    Public Property ReturnUrl As String

    <Display(Name:="Remember this browser?")>
    Public Property RememberBrowser As Boolean

    Public Property RememberMe As Boolean
End Class
