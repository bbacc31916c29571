' Stand-in patch for MySql.Data 6.9.5, which predates MariaDB's charset name "utf8mb3": before the
' first connection it maps that name as "utf8". ASP.NET runs Register for the assemblies in bin.
Imports System.Collections
Imports System.Reflection

<Assembly: System.Web.PreApplicationStartMethod(GetType(MySqlCharSetCompat), "Register")>

Public Class MySqlCharSetCompat
    Public Shared Sub Register()
        Dim charSetMap = GetType(MySql.Data.MySqlClient.MySqlConnection).Assembly.GetType("MySql.Data.MySqlClient.CharSetMap")
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(charSetMap.TypeHandle)
        Dim mapping = DirectCast(charSetMap.GetField("mapping", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), IDictionary)
        If Not mapping.Contains("utf8mb3") Then mapping("utf8mb3") = mapping("utf8")
    End Sub
End Class
