' Stand-in for the CSLA .NET framework, which NuGet does not serve here: only the members
' WineDraw.Foundation calls. A list base holds its children as a plain collection.
Namespace Csla
    Public MustInherit Class BusinessBase(Of T As BusinessBase(Of T))
        Public ReadOnly Property IsChild As Boolean

        Protected Sub MarkAsChild()
            _IsChild = True
        End Sub
    End Class

    Public MustInherit Class BusinessListBase(Of T As BusinessListBase(Of T, C), C As BusinessBase(Of C))
        Inherits System.Collections.ObjectModel.Collection(Of C)
    End Class
End Namespace
