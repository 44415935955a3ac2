' Opens a stored report definition in the FastReport web designer. On the first request, Page_Load
' reads one row from the Web_Report table, copies its report file name and SQL columns into
' fields, and calls show_report. show_report builds a full-size WebReport, registers data read
' from an XML file in the reporting folder, loads the report file from that folder and adds the
' designer control to the form.
Imports FastReport.Web

Public Class editreport
    Inherits System.Web.UI.Page

    Private db As New clsDatahandling
    Public ds As New DataSet
    Private Reportfile As String
    Private SQLScript As String
    Private sqltype As String
    Private sql As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then

            Dim ReportID As Integer = CInt(Request.QueryString("ReportID"))
            ReportID = 18
            ds = db.Get_Tabledata("Select * from Web_Report where id=" & ReportID.ToString, False, True)
            ' Only the first row of the first returned table is read, and the designer is prepared
            ' only when that row came back.
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Reportfile = ds.Tables(0).Rows(0).Item("Reportdatei")
                SQLScript = ds.Tables(0).Rows(0).Item("sql")
                sqltype = ds.Tables(0).Rows(0).Item("sqltype")
                show_report(True)
            End If
        End If
    End Sub

    Sub show_report(ByVal design As Boolean)
        Try
            Dim newReport As WebReport = New WebReport
            newReport.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            newReport.Height = System.Web.UI.WebControls.Unit.Percentage(100)

            Dim relative_folder = "~/reporting/"


            Dim reportData As Data.DataSet = New DataSet
            ' The data set is filled from an XML file and registered under the name Daten, which
            ' is the name the report file uses to find its data source.
            reportData.ReadXml(Server.MapPath(relative_folder & "gaga.xml"))

            'Set the next line to read in the data that correspond to the report
            newReport.Report.RegisterData(reportData, "Daten")
            ' The data is registered before the report file is loaded, so the loaded report can
            ' bind to it.
            newReport.Report.Load(Server.MapPath(relative_folder & Reportfile))
            newReport.DesignReport = True
            newReport.DesignScriptCode = False
            newReport.Debug = True
            newReport.DesignerPath = "~/WebReportDesigner/index.html"
            newReport.DesignerLocale = "en"

            newReport.DesignerSaveCallBack = "~/Home/SaveDesignedReport"
            newReport.ID = "DesignReport"
            ' The control is added last, so the designer appears only if every earlier step in the
            ' Try block succeeded.
            form1.Controls.Add(newReport)
        Catch ex As Exception
        End Try

    End Sub

End Class
