''' <summary>
''' The MDI child that Form3's Test > Mdi Form menu opens.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Form1"
    End Sub
End Class
