<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>@ViewData("Message") - WineDraw</title>
</head>
<body>
    <nav>
        @Html.ActionLink("Home", "Index", "Home") |
        @Html.ActionLink("Party", "Party", "Home") |
        @Html.ActionLink("Rules", "Rules", "Home") |
        @Html.ActionLink("Teams", "Teams", "Home") |
        @Html.ActionLink("Eliminated Players", "Recent", "Home") |
        @Html.ActionLink("Winners", "Winners", "Home") |
        @Html.ActionLink("Eliminate", "Eliminate", "Home") |
        @Html.ActionLink("Jokes", "Joke", "Home") |
        @Html.ActionLink("Results", "PartyApp", "Home") |
        <a href="~/test.aspx">Test</a> |
        @If Request.IsAuthenticated Then
            @Using Html.BeginForm("LogOff", "Account", FormMethod.Post, New With {.style = "display:inline"})
                @Html.AntiForgeryToken()
                @Html.ActionLink("Hello " & User.Identity.GetUserName() & "!", "Index", "Manage")
                @<input type="submit" value="Log off" />
            End Using
        Else
            @Html.ActionLink("Register", "Register", "Account")
            @:|
            @Html.ActionLink("Log in", "Login", "Account")
        End If
    </nav>
    @RenderBody()
</body>
</html>
