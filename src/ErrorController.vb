''' <summary>
''' Renders the pages the viewer redirects to for general errors, build mismatches and passphrase
''' lockouts.
''' </summary>
Public Class ErrorController
    Inherits System.Web.Mvc.Controller

    Function GeneralError() As ActionResult
        Return View()
    End Function

    Function BuildMismatch() As ActionResult
        Return View()
    End Function

    Function Lockout() As ActionResult
        Return View()
    End Function

End Class
