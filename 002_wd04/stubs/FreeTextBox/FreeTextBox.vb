' Stand-in for the FreeTextBox rich-text editor control, which no package registry serves here:
' a multi-line text box whose Text is the message as entered. TextBox's validation property lets a
' RequiredFieldValidator check it.
Public Class FreeTextBox
    Inherits System.Web.UI.WebControls.TextBox

    Public Sub New()
        TextMode = System.Web.UI.WebControls.TextBoxMode.MultiLine
    End Sub

End Class
