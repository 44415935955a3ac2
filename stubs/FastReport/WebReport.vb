' Stand-in for FastReport and FastReport.Web, which no registry serves here. A plain renderer:
' no report engine and no designer. Report.Load reads the report file and Report.RegisterData
' keeps the data; WebReport shows one plain block naming the loaded file, the registered data
' and, in design mode, the designer settings.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace FastReport

    Public Class Report
        Public ReadOnly Property FileName As String
        Public ReadOnly Property Data As New Dictionary(Of String, Data.DataSet)

        Public Sub Load(ByVal fileName As String)
            ' Fails as a real load would when the file is missing.
            IO.File.ReadAllText(fileName)
            _FileName = fileName
        End Sub

        Public Sub RegisterData(ByVal data As Data.DataSet, ByVal name As String)
            Me.Data(name) = data
        End Sub
    End Class

End Namespace

Namespace FastReport.Web

    Public Class WebReport
        Inherits WebControl

        Public ReadOnly Property Report As New Report
        Public Property DesignReport As Boolean
        Public Property DesignScriptCode As Boolean
        Public Property Debug As Boolean
        Public Property DesignerPath As String
        Public Property DesignerLocale As String
        Public Property DesignerSaveCallBack As String

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Report.FileName Is Nothing Then Return
            Dim text As String = "Report " & IO.Path.GetFileName(Report.FileName)
            For Each item In Report.Data
                text &= "; data " & item.Key & " (" & String.Join(", ", item.Value.Tables.Cast(Of Data.DataTable).Select(Function(t) t.TableName)) & ")"
            Next
            If DesignReport Then
                text &= "; designer " & DesignerPath & ", locale " & DesignerLocale & ", save callback " & DesignerSaveCallBack
            End If
            writer.WriteEncodedText(text)
        End Sub
    End Class

End Namespace
