<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form3
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MdiFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestSecondToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestSubItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestToolStripMenuItem, Me.TestSecondToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(356, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MdiFormToolStripMenuItem, Me.TestFormToolStripMenuItem})
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.TestToolStripMenuItem.Text = "Test"
        '
        'MdiFormToolStripMenuItem
        '
        Me.MdiFormToolStripMenuItem.Name = "MdiFormToolStripMenuItem"
        Me.MdiFormToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.MdiFormToolStripMenuItem.Text = "Mdi Form"
        '
        'TestFormToolStripMenuItem
        '
        Me.TestFormToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestSubItemToolStripMenuItem})
        Me.TestFormToolStripMenuItem.Name = "TestFormToolStripMenuItem"
        Me.TestFormToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.TestFormToolStripMenuItem.Text = "Test Form"
        '
        'TestSecondToolStripMenuItem
        '
        Me.TestSecondToolStripMenuItem.Name = "TestSecondToolStripMenuItem"
        Me.TestSecondToolStripMenuItem.Size = New System.Drawing.Size(77, 20)
        Me.TestSecondToolStripMenuItem.Text = "TestSecond"
        '
        'TestSubItemToolStripMenuItem
        '
        Me.TestSubItemToolStripMenuItem.Name = "TestSubItemToolStripMenuItem"
        Me.TestSubItemToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.TestSubItemToolStripMenuItem.Text = "Test Sub Item"
        '
        'Form3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(356, 284)
        Me.Controls.Add(Me.MenuStrip1)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form3"
        Me.Text = "Form3"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents TestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MdiFormToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestFormToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestSecondToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestSubItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
