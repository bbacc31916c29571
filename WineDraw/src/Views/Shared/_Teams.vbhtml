@ModelType IEnumerable(Of Team)
@For Each t As Team In Model
    @<h3>Team @t.TeamNum</h3>
    @<ul>
        @For Each p As Player In t.Players
            @<li>@p.Name</li>
        Next
    </ul>
Next
