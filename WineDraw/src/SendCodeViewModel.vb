' Holds the selected provider and the selectable providers, plus the ReturnUrl and RememberMe
' values.
Imports System.Collections.Generic
Imports System.Web.Mvc

Public Class SendCodeViewModel
    Public Property SelectedProvider As String
    Public Property Providers As ICollection(Of SelectListItem)
    Public Property ReturnUrl As String
    Public Property RememberMe As Boolean
End Class
