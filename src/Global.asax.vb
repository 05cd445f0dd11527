Namespace ASP

    ' The application class that Global.asax names; the page reaches it through ApplicationInstance.
    Public Class GlobalParam
        Inherits System.Web.HttpApplication
    End Class

End Namespace
