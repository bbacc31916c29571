<h2>@ViewData("Message")</h2>
<table>
    @For Each p As Player In Players.Fetch().Where(Function(x) x.isElim).OrderByDescending(Function(x) x.EliminationDate)
        @<tr><td>@p.Name</td><td>Team @p.TeamNum</td><td>@p.elimDateStr</td></tr>
    Next
</table>
