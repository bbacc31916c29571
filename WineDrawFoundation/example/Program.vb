Imports WineDraw.Foundation

' Prints each team of the players file on the FTP server that App.config's PlayersFtpUrl names.
Module Program
    Sub Main()
        For Each team In TeamCollection.FetchTeamsFTP()
            Console.WriteLine("Team {0}{1}", team.TeamNum, If(team.IsEliminated, " (eliminated)", ""))
            For Each player In team.Players
                Console.WriteLine("  {0} {1}", player.Name, player.elimDateStr)
            Next
        Next
    End Sub
End Module
