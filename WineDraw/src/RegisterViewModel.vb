Imports System.ComponentModel.DataAnnotations

Public Class RegisterViewModel
    <Required>
    <EmailAddress>
    <Display(Name:="Email")>
    Public Property Email As String

    ''' <summary>
    ''' In the message, {0} is the display name and {2} is MinimumLength, giving "The Password must
    ''' be at least 6 characters long."; 6 to 100 characters pass.
    ''' </summary>
    <Required>
    <StringLength(100, ErrorMessage:="The {0} must be at least {2} characters long.", MinimumLength:=6)>
    <DataType(DataType.Password)>
    <Display(Name:="Password")>
    Public Property Password As String

    ''' <summary>
    ''' This field is not Required; Compare rejects any value that differs from Password.
    ''' </summary>
    <DataType(DataType.Password)>
    <Display(Name:="Confirm password")>
    <Compare("Password", ErrorMessage:="The password and confirmation password do not match.")>
    Public Property ConfirmPassword As String
End Class
