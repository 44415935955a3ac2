''' <summary>
''' Renames a file in the reporting folder from the name in the ReportUUID query value to the name
''' in ReportID. Before renaming, it checks that both resolved paths stay inside that folder.
''' </summary>
Public Class savecallback
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim path_report As String = Server.MapPath("~/reporting") & "/" & Request.QueryString("ReportID")
        Dim path_uuid As String = Server.MapPath("~/reporting") & "/" & Request.QueryString("ReportUUID")
        Dim baseFolder As String = Server.MapPath("~/reporting")
        If Not IsInsideFolder(baseFolder, path_uuid) OrElse Not IsInsideFolder(baseFolder, path_report) Then
            Return
        End If
        Rename(path_uuid, path_report)
    End Sub

    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        ' The trailing separator stops a sibling folder such as reporting2 from passing the prefix
        ' test for reporting.
        Dim root As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
