Namespace ASP

    ' The application class that the page's ApplicationInstance names; there is no Global.asax.
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
