Imports System.Net

Public Class Players
    Inherits List(Of Player)

    Public Shared Function Fetch() As Players
        Return FromTable(DBConn.ExecuteDataTable("SELECT [Id], [Name], [TeamNum], [EliminationDate] FROM [Players]"))
    End Function

    ''' <summary>
    ''' Reads the players file, a DataSet XML carrying its schema, from the FTP address in the
    ''' PlayersFtpUrl setting.
    ''' </summary>
    Public Shared Function FetchFTP() As Players
        Dim request = DirectCast(WebRequest.Create(ConfigurationManager.AppSettings("PlayersFtpUrl")), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.DownloadFile
        Dim ds As New DataSet
        Using response = request.GetResponse(), stream = response.GetResponseStream()
            ds.ReadXml(stream)
        End Using
        Return FromTable(ds.Tables(0))
    End Function

    Private Shared Function FromTable(table As DataTable) As Players
        Dim list As New Players
        For Each dr As DataRow In table.Rows
            list.Add(New Player(dr))
        Next
        Return list
    End Function
End Class
