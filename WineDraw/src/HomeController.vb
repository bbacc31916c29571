' Serves the site's static pages: each action puts a heading in ViewData("Message") and renders
' the view named after the action, with no model and no input.
Imports System.Web.Mvc

Public Class HomeController
    Inherits Controller

    ''' <summary>
    ''' Index sets no message, so its view gets no Message entry.
    ''' </summary>
    Function Index() As ActionResult
        Return View()
    End Function

    Function Recent() As ActionResult
        ViewData("Message") = "Eliminated Players"
        Return View()
    End Function

    Function Party() As ActionResult
        ViewData("Message") = "Christmas Party Details"
        Return View()
    End Function

    Function Rules() As ActionResult
        ViewData("Message") = "Rules"
        Return View()
    End Function

    Function Teams() As ActionResult
        ViewData("Message") = "Teams"
        Return View()
    End Function

    Function Winners() As ActionResult
        ViewData("Message") = "Winners"
        Return View()
    End Function

    Function Eliminate() As ActionResult
        ViewData("Message") = "You out sucka!"
        Return View()
    End Function

    Function Joke() As ActionResult
        ViewData("Message") = "Jokes"
        Return View()
    End Function

    Function PartyApp() As ActionResult
        ViewData("Message") = "Results"
        ' PartialView renders without the layout page, so this output can be inserted into another
        ' page.
        Return PartialView()
    End Function

End Class
