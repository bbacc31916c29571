Imports Microsoft.AspNet.Identity.EntityFramework

''' <summary>
''' Startup's per-request CreatePerOwinContext calls Create.
''' </summary>
Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of ApplicationUser)

    Public Sub New()
        ' Reads the DefaultConnection connection string; False skips Identity's check for a
        ' version 1 schema.
        MyBase.New("DefaultConnection", throwIfV1Schema:=False)
    End Sub

    Public Shared Function Create() As ApplicationDbContext
        Return New ApplicationDbContext()
    End Function
End Class
