''' <summary>
''' Holds just one ReturnUrl string; it carries no other data or behavior.
''' </summary>
Public Class ExternalLoginListViewModel
    Public Property ReturnUrl As String
End Class
