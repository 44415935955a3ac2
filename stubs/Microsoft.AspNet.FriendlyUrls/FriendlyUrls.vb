' Stand-in for Microsoft.AspNet.FriendlyUrls, which no registry serves here: the mobile/desktop
' view switch only. The chosen view is kept in a cookie; without one, the browser's own
' description of the device decides. ViewSwitchModule (registered in Web.config) renders pages on
' X.Master through X.Mobile.Master in the mobile view.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.Routing
Imports System.Web.UI

Namespace Microsoft.AspNet.FriendlyUrls

    Public Module FriendlyUrlExtensions
        Friend Const ViewCookie As String = "FriendlyUrls.View"

        ''' <summary>Registers the route "AspNet.FriendlyUrls.SwitchView" (SwitchView/{view}).</summary>
        <Extension>
        Public Sub EnableFriendlyUrls(ByVal routes As RouteCollection)
            routes.Add("AspNet.FriendlyUrls.SwitchView", New Route("SwitchView/{view}", New SwitchViewHandler()))
        End Sub
    End Module

    ''' <summary>Records the chosen view for the visitor and sends them back to ReturnUrl.</summary>
    Friend Class SwitchViewHandler
        Implements IRouteHandler, IHttpHandler

        Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
            Return Me
        End Function

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim view = CStr(context.Request.RequestContext.RouteData.Values("view"))
            context.Response.Cookies.Add(New HttpCookie(ViewCookie, If(String.Equals(view, "Mobile", StringComparison.OrdinalIgnoreCase), "Mobile", "Desktop")) With {.Path = "/"})
            Dim returnUrl = context.Request.QueryString("ReturnUrl")
            context.Response.Redirect(If(String.IsNullOrEmpty(returnUrl), "~/", returnUrl), False)
        End Sub
    End Class

    ''' <summary>In the mobile view, a page on X.Master renders through X.Mobile.Master.</summary>
    Public Class ViewSwitchModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PreRequestHandlerExecute,
                Sub()
                    Dim page = TryCast(app.Context.Handler, Page)
                    If page Is Nothing OrElse Not Resolvers.WebFormsFriendlyUrlResolver.IsMobileView(New HttpContextWrapper(app.Context)) Then Return
                    AddHandler page.PreInit,
                        Sub()
                            Dim master = page.MasterPageFile
                            If master IsNot Nothing AndAlso master.EndsWith(".Master", StringComparison.OrdinalIgnoreCase) AndAlso Not master.EndsWith(".Mobile.Master", StringComparison.OrdinalIgnoreCase) Then
                                page.MasterPageFile = master.Substring(0, master.Length - 7) & ".Mobile.Master"
                            End If
                        End Sub
                End Sub
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

End Namespace

Namespace Microsoft.AspNet.FriendlyUrls.Resolvers

    Public Class WebFormsFriendlyUrlResolver

        ''' <summary>The view that the visitor chose; where none was chosen, what the browser says of the device.</summary>
        Public Shared Function IsMobileView(ByVal httpContext As HttpContextBase) As Boolean
            Dim chosen = httpContext.Request.Cookies(FriendlyUrlExtensions.ViewCookie)
            If chosen IsNot Nothing Then Return chosen.Value = "Mobile"
            Return httpContext.Request.Browser IsNot Nothing AndAlso httpContext.Request.Browser.IsMobileDevice
        End Function

    End Class

End Namespace
