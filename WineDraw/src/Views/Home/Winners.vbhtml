<h2>@ViewData("Message")</h2>
@Html.Partial("_Teams", TeamCollection.FetchTeams().Where(Function(t) Not t.IsEliminated))
