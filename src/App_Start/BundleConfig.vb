Imports System.Web.Optimization

Public Module BundleConfig
    ' The stylesheet bundle that both master pages render.
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
        bundles.Add(New StyleBundle("~/Content/css").Include("~/Content/Site.css"))
    End Sub
End Module
