''' <summary>
''' At startup, maps the default route, records the site folder without a trailing slash and the
''' configured API key, and then loads the system settings.
''' </summary>
Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        RouteTable.Routes.MapRoute("Default", "{controller}/{action}/{id}", New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})

        GlobalSettings.SelfDestructFolder = HttpRuntime.AppDomainAppPath.TrimEnd("/"c, "\"c)
        GlobalSettings.Key = ConfigurationManager.AppSettings("APIKey")

        Common.QuerySystemSettings()
    End Sub

End Class
