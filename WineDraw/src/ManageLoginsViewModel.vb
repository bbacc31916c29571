' Pairs the user's linked logins with a separate list of OWIN authentication provider
' descriptions.
Imports System.Collections.Generic
Imports Microsoft.AspNet.Identity
Imports Microsoft.Owin.Security

Public Class ManageLoginsViewModel
    Public Property CurrentLogins As IList(Of UserLoginInfo)
    Public Property OtherLogins As IList(Of AuthenticationDescription)
End Class
