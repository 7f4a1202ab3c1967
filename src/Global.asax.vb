''' <summary>
''' At start-up, ties WithinDaysAttribute to WithinDaysValidator and maps routes defaulting to
''' Customer/Index.
''' </summary>
Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        DataAnnotationsModelValidatorProvider.RegisterAdapter(GetType(WithinDaysAttribute), GetType(WithinDaysValidator))
        RouteTable.Routes.MapRoute("Default", "{controller}/{action}/{id}", New With {.controller = "Customer", .action = "Index", .id = UrlParameter.Optional})
    End Sub
End Class
