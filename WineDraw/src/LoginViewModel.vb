Imports System.ComponentModel.DataAnnotations

Public Class LoginViewModel
    <Required>
    <EmailAddress>
    <Display(Name:="Email")>
    Public Property Email As String

    ''' <summary>
    ''' Rendered as a masked input through DataType; unlike RegisterViewModel, it has no length
    ''' rule.
    ''' </summary>
    <Required>
    <DataType(DataType.Password)>
    <Display(Name:="Password")>
    Public Property Password As String

    ''' <summary>
    ''' An unchecked box binds as False.
    ''' </summary>
    <Display(Name:="Remember me?")>
    Public Property RememberMe As Boolean
End Class
