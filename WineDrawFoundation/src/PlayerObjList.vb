' Builds players from database rows or plain values, each with an optional elimination time, and
' groups them into teams. Eliminate stamps the current time on a player and writes it to that
' player's row in the Players table. A team counts as eliminated once all its players are.
' TeamCollection builds one child Team per distinct team number found in the fetched player list.
Imports Csla
Public Class Player
    Public Property Name As String
    Public Property Id As Integer
    Public Property TeamNum As Integer
    Public Property EliminationDate As DateTime?
    Public Sub New(dr As DataRow)
        Me.Id = CInt(dr("Id"))
        Me.Name = CStr(dr("Name"))
        Me.TeamNum = CInt(dr("TeamNum"))
        If Not IsDBNull(dr("EliminationDate")) Then
            Me.EliminationDate = DirectCast(dr("EliminationDate"), DateTime?)
        End If
    End Sub
    Public Sub New(id As Integer, team As Integer, name As String)
        Me.Id = id
        Me.TeamNum = team
        Me.Name = name
        Me.EliminationDate = Nothing
    End Sub
    Friend Sub Eliminate()
        ' Set before the UPDATE so the object and the saved row hold the same time; the sortable
        ' format "s" (yyyy-MM-ddTHH:mm:ss) reads the same in every culture and in the database.
        Me.EliminationDate = Now
        DBConn.ExecuteNonReader(String.Format(
            "UPDATE [Players] " &
            "SET [EliminationDate] = {0} " &
            "WHERE [Id]={1}", DBConn.SqlParse(Me.EliminationDate.Value.ToString("s")), Me.Id))
    End Sub
    Public ReadOnly Property isElim As Boolean
        Get
            Return Me.EliminationDate.HasValue
        End Get
    End Property
    Public ReadOnly Property elimDateStr As String
        Get
            If isElim Then
                ' Shifts the stored time back seven hours before taking the culture-dependent
                ' short date, so an elimination stored at 03:00 shows the previous day's date.
                Return Me.EliminationDate.Value.AddHours(-7).ToShortDateString
            Else
                Return "" ' didn't die
            End If
        End Get
    End Property
End Class
Public Class Team
    Inherits BusinessBase(Of Team)
    Public Property TeamNum As Integer
    Public Property Players As New List(Of Player)
    Public ReadOnly Property IsEliminated As Boolean
        Get
            ' A team with no players would count as eliminated, since 0 equals 0, but the fetch
            ' methods only create teams that have at least one player.
            Return CountEliminated = Players.Count
        End Get
    End Property
    Public ReadOnly Property CountEliminated As Integer
        Get
            Return Players.Where(Function(x) x.isElim).Count
        End Get
    End Property
    Public Sub New()
        ' Marks the team as a CSLA child, so it is saved through its parent list rather than on
        ' its own.
        MarkAsChild()
    End Sub
End Class

Public Class TeamCollection
    Inherits BusinessListBase(Of TeamCollection, Team)
    Public Shared Function FetchTeams() As TeamCollection
        Dim plist As Players = Players.Fetch
        Dim returnValue As New TeamCollection
        ' Team numbers are made distinct and sorted ascending: players on teams 3, 1, 3 yield team
        ' 1, then team 3 holding both of its players in list order.
        For Each teamNum In
            (From p In plist
             Select tn = p.TeamNum).Distinct.ToList.
            OrderBy(Function(x) x)
            Dim thisTeam As New Team
            thisTeam.TeamNum = teamNum
            thisTeam.Players.AddRange(From x In plist Where x.TeamNum = teamNum
                                      Select x)
            returnValue.Add(thisTeam)
        Next
        Return returnValue
    End Function
    ''' <summary>
    ''' Groups teams the same way as FetchTeams, differing only in the list that Players.FetchFTP
    ''' returns.
    ''' </summary>
    Public Shared Function FetchTeamsFTP() As TeamCollection
        Dim plist As Players = Players.FetchFTP()
        Dim returnValue As New TeamCollection
        For Each teamNum In
            (From p In plist
             Select tn = p.TeamNum).Distinct.ToList.
            OrderBy(Function(x) x)
            Dim thisTeam As New Team
            thisTeam.TeamNum = teamNum
            thisTeam.Players.AddRange(From x In plist Where x.TeamNum = teamNum
                                      Select x)
            returnValue.Add(thisTeam)
        Next
        Return returnValue
    End Function
End Class
