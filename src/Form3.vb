''' <summary>
''' Runs a maximized MDI container with a custom menu renderer; the menu opens Form1 children, and
''' the message hook shows a box whenever 544 appears in a message.
''' </summary>
Public Class Form3

    Private Sub MdiFormToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MdiFormToolStripMenuItem.Click
        Dim newMDI As New Form1
        ' MdiParent is set before Show so the child opens inside this form.
        newMDI.MdiParent = Me
        newMDI.Show()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Tests the ID and both parameters, so any one equal to 544 triggers.
        If (m.Msg = 544) Or (m.LParam.ToInt64 = 544) Or (m.WParam.ToInt64 = 544) Then
            MsgBox("detected")
        End If
        ' Runs after the check, so every message still reaches the base form.
        MyBase.WndProc(m)
    End Sub

    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rndr As New clsDisMainMenuRender(Color.DarkGray, Color.WhiteSmoke, Color.DarkGray)
        MenuStrip1.Renderer = rndr
        Me.WindowState = FormWindowState.Maximized
    End Sub
End Class
