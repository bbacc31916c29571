Imports MySql.Data.MySqlClient
Imports WineDraw.Foundation
Imports Xunit

''' <summary>
''' The game pages over the Players table, which each test fills anew.
''' </summary>
Public Class GameTests
    Private ReadOnly browser As New Browser

    Public Sub New()
        WebStubs.MySqlCharSetCompat.Register()
        ' xUnit makes a new instance per test, so each test starts with an empty Players table.
        DBConn.ExecuteNonReader("DELETE FROM [Players]")
    End Sub

    Private Sub AddPlayer(id As Integer, name As String, team As Integer, Optional eliminated As DateTime? = Nothing)
        ' Uses parameters rather than DBConn's SQL strings; the values go in the table's column
        ' order: id, name, team, elimination date.
        Using conn As New MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("WineDraw").ConnectionString),
              cmd As New MySqlCommand("INSERT INTO Players VALUES (@id, @name, @team, @elim)", conn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@name", name)
            cmd.Parameters.AddWithValue("@team", team)
            ' Nothing becomes DBNull, which is a player who has not been eliminated.
            cmd.Parameters.AddWithValue("@elim", If(eliminated, CObj(DBNull.Value)))
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AssertInOrder(ParamArray parts As String())
        ' Each search starts at the last hit, so the parts must appear in order; in "Team 1 Bob",
        ' Team 1 is found at 0 and Bob at 7.
        Dim at = 0
        For Each part In parts
            at = browser.Page.IndexOf(part, at)
            ' IndexOf gives -1 when the part does not appear from at onward.
            Assert.True(at >= 0, part & " missing or out of order in " & browser.Page)
        Next
    End Sub

    <Fact>
    Public Sub HomeShowsIndexInLayoutWithEveryPageAndAccountLinks()
        browser.GetPage("/")
        ' The page links come first, then the account links, then Index's text.
        AssertInOrder("/Home/Party", "/Home/Rules", "/Home/Teams", "/Home/Recent", "/Home/Winners", "/Home/Eliminate", "/Home/Joke", "/Home/PartyApp", "/test.aspx", "Register", "Log in", "Christmas party elimination game")
    End Sub

    <Fact>
    Public Sub InfoPagesShowTheirMessageInLayout()
        ' Each entry has the form action:heading.
        For Each page In {"Party:Christmas Party Details", "Rules:Rules", "Joke:Jokes", "Eliminate:You out sucka!"}
            browser.GetPage("/Home/" & page.Split(":"c)(0))
            AssertInOrder("<nav>", "<h2>" & page.Split(":"c)(1) & "</h2>")
        Next
    End Sub

    <Fact>
    Public Sub PartyAppShowsMessageWithoutLayout()
        browser.GetPage("/Home/PartyApp")
        ' After trimming whitespace the page is only the heading, so no layout is rendered.
        Assert.Equal("<h2>Results</h2>", browser.Page.Trim())
    End Sub

    <Fact>
    Public Sub TeamsListsEachTeamInOrderWithItsOwnPlayers()
        Assert.Empty(TeamCollection.FetchTeams())
        AddPlayer(1, "Ann", 2)
        AddPlayer(2, "Bob", 1)
        AddPlayer(3, "Cy", 2, #12/15/2026 3:00:00 AM#)
        browser.GetPage("/Home/Teams")
        ' Teams come out in ascending number, whatever the insert order.
        AssertInOrder("Team 1", "Bob", "Team 2", "Ann", "Cy")
        ' One h3 per team: three players make two teams.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(browser.Page, "<h3>").Count)
    End Sub

    <Fact>
    Public Sub RecentListsEliminatedPlayersOnTheDaySevenHoursEarlier()
        AddPlayer(1, "Ann", 1)
        ' Bob is out at 3 AM on the 15th; seven hours earlier is 8 PM on the 14th, the date the
        ' test expects.
        AddPlayer(2, "Bob", 1, #12/15/2026 3:00:00 AM#)
        browser.GetPage("/Home/Recent")
        AssertInOrder("Eliminated Players", "Bob", #12/14/2026#.ToShortDateString())
        Assert.DoesNotContain("Ann", browser.Page)
    End Sub

    <Fact>
    Public Sub EliminateStoresItsTimeWhateverTheCulture()
        AddPlayer(1, "Ann", 1)
        Dim ann = Players.Fetch()(0), culture = Threading.Thread.CurrentThread.CurrentCulture
        ' en-GB puts the day before the month; Finally restores the culture even if Invoke throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            ' Eliminate is not public, so reflection calls it.
            GetType(Player).GetMethod("Eliminate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ann, Nothing)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The time Eliminate set in memory must match the stored time to the second, using format
        ' s.
        Assert.Equal(ann.EliminationDate.Value.ToString("s"), Players.Fetch()(0).EliminationDate.Value.ToString("s"))
    End Sub

    <Fact>
    Public Sub WinnersShowsOnlyTeamsWithAPlayerLeft()
        ' Team 1's only player is out; team 2 still has Cy.
        AddPlayer(1, "Ann", 1, #12/14/2026 9:00:00 PM#)
        AddPlayer(2, "Bob", 2, #12/14/2026 9:00:00 PM#)
        AddPlayer(3, "Cy", 2)
        browser.GetPage("/Home/Winners")
        ' A surviving team still lists its eliminated players.
        AssertInOrder("Team 2", "Bob", "Cy")
        Assert.DoesNotContain("Team 1", browser.Page)
    End Sub

    <Fact>
    Public Sub TestPageRendersItsForm()
        browser.GetPage("/test.aspx")
        Assert.Contains("id=""form1""", browser.Page)
    End Sub

    <Fact>
    Public Sub FetchTeamsFtpBuildsTeamsFromThePlayersFile()
        ' Reads the FTP players file, not the database, so the emptied table does not matter.
        Dim teams = TeamCollection.FetchTeamsFTP()
        Assert.Equal({1, 2, 3}, teams.Select(Function(t) t.TeamNum))
        Assert.Equal({"Holly", "Ivy"}, teams(0).Players.Select(Function(p) p.Name))
        Assert.False(teams(0).Players(0).EliminationDate.HasValue)
        Assert.Equal(#12/18/2026 10:15:00 PM#, teams(0).Players(1).EliminationDate.Value)
        Assert.Equal({False, True, False}, teams.Select(Function(t) t.IsEliminated))
    End Sub
End Class
