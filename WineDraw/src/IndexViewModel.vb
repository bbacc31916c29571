' Bundles an account's password, external login, phone number, two-factor and remembered-browser
' status for display.
Imports System.Collections.Generic
Imports Microsoft.AspNet.Identity

Public Class IndexViewModel
    Public Property HasPassword As Boolean
    Public Property Logins As IList(Of UserLoginInfo)
    Public Property PhoneNumber As String
    Public Property TwoFactor As Boolean
    Public Property BrowserRemembered As Boolean
End Class
