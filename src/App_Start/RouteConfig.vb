Imports System.Web.Routing
Imports Microsoft.AspNet.FriendlyUrls

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.EnableFriendlyUrls()
        ' The save callback that editreport gives the report designer.
        routes.MapPageRoute("SaveDesignedReport", "Home/SaveDesignedReport", "~/savecallback.aspx")
    End Sub
End Module
