''' <summary>
''' Login page that checks the entered user ID and password against the database and shows a message
''' when they are unknown or when the user's type is not 1.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Dim dt As New DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            txtUserID.Text = ""
            txtPasswort.Text = ""
        End If
    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim db As New clsDatahandling
        Dim eintragnr As Integer = db.Check_User(txtUserID.Text, txtPasswort.Text)
        ' Check_User's result serves as the user's entry number; only a value above zero counts as
        ' a match and is then used to look up the user type.
        If eintragnr > 0 Then
            dt = db.Get_UserUsertype(eintragnr)
            'Userart Arbeitskraft hat Zugriff auf diese App
            If dt.Rows(0).Item("UserType") <> 1 Then
                lblMessage.Text = "Sie sind nicht berechtigt, diese Anwendung zu verwenden."
            End If
        Else
            lblMessage.Text = "Benutzer / Passwort unbekannt."
        End If
    End Sub
End Class
