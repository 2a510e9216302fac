Imports System.Web.Http

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' Convention route: api/Freight/5 reaches FreightController with id "5". Because id is
        ' optional, api/Freight selects the action without an id.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
    End Sub
End Module
