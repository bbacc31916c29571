''' <summary>
''' Holds a single Purpose string; it carries no other data or behavior.
''' </summary>
Public Class FactorViewModel
    Public Property Purpose As String
End Class
