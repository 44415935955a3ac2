' Stand-in for Telerik.Web.UI, which no registry serves here: only the two controls that the
' login page uses, as plain ASP.NET controls (a text box and a label).
Namespace Telerik.Web.UI

    Public Class RadTextBox
        Inherits System.Web.UI.WebControls.TextBox
    End Class

    Public Class RadLabel
        Inherits System.Web.UI.WebControls.Label
    End Class

End Namespace
