' Page_Load works out whether the current request is shown in the mobile or the desktop view and
' builds a link to the other view. It fills three properties that only this control can set but
' markup can read. The link goes to the FriendlyUrls switch-view route and carries the current
' URL, so the switch can return to the same page.
Imports Microsoft.AspNet.FriendlyUrls.Resolvers
Imports System.Web

Public Partial Class ViewSwitcher
    Inherits System.Web.UI.UserControl

    Private m_CurrentView As String
    Private m_AlternateView As String
    Private m_SwitchUrl As String

    ' These properties can be used to access this values from markup
    Protected Property CurrentView() As String
        Get
            Return m_CurrentView
        End Get
        Private Set(value As String)
            m_CurrentView = value
        End Set
    End Property

    Protected Property AlternateView() As String
        Get
            Return m_AlternateView
        End Get
        Private Set(value As String)
            m_AlternateView = value
        End Set
    End Property

    Protected Property SwitchUrl() As String
        Get
            Return m_SwitchUrl
        End Get
        Private Set(value As String)
            m_SwitchUrl = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim isMobile = WebFormsFriendlyUrlResolver.IsMobileView(New HttpContextWrapper(Context))
        CurrentView = If(isMobile, "Mobile", "Desktop")
        AlternateView = If(isMobile, "Desktop", "Mobile")

        Dim url = GetRouteUrl("AspNet.FriendlyUrls.SwitchView", New With {.view = AlternateView})
        ' The raw URL is URL-encoded so that its own query string stays inside the single
        ' ReturnUrl parameter instead of splitting into separate parameters.
        url = url & "?ReturnUrl=" & HttpUtility.UrlEncode(Request.RawUrl)
        SwitchUrl = url
    End Sub

End Class
