' Holds the chosen two-factor provider and the dropdown items offered for choosing it.
Imports System.Collections.Generic
Imports System.Web.Mvc

Public Class ConfigureTwoFactorViewModel
    Public Property SelectedProvider As String
    Public Property Providers As ICollection(Of SelectListItem)
End Class
