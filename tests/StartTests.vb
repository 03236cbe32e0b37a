''' <summary>
''' Checks form-level skinning against the shipped skin's background colour. It covers SkinMdiForm
''' on Form3 and on the child its first menu item opens, SkinForm on controls added afterwards, and
''' ApplySkin once SkinFile points at another file.
''' </summary>
Public Class StartTests
    Private Shared ReadOnly SkinGreen As Color = Color.FromArgb(210, 225, 240)

    <Fact>
    Public Sub SkinMdiFormSkinsForm3AndTheForm1ChildItsMenuOpens()
        Using f As New Form3
            f.Show()
            Pump()
            Dim engine As New MyControlEngine.MyControlEngine
            engine.SkinFile = SkinPath
            engine.SkinMdiForm(f.Handle)
            SameColor(SkinGreen, f.BackColor)

            Dim testMenu As ToolStripMenuItem = DirectCast(f.MainMenuStrip.Items(0), ToolStripMenuItem)
            ' The first item of the first menu opens a Form1 as MDI child after skinning, and that
            ' child must be skinned as well.
            testMenu.DropDownItems(0).PerformClick()
            Pump()
            Assert.IsType(Of Form1)(f.ActiveMdiChild)
            SameColor(SkinGreen, f.ActiveMdiChild.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ControlsAddedToASkinnedFormLaterAreSkinnedToo()
        Using f As Form = ShownForm()
            Dim engine As New MyControlEngine.MyControlEngine
            engine.SkinFile = SkinPath
            engine.SkinForm(f.Handle)

            ' These are added after SkinForm; the button, nested in a panel added later, shows
            ' that children of late additions are reached too.
            Dim label As New Label, panel As New Panel, button As New Button
            f.Controls.Add(label)
            f.Controls.Add(panel)
            panel.Controls.Add(button)
            SameColor(SkinGreen, label.BackColor)
            SameColor(SkinGreen, panel.BackColor)
            Assert.Equal(FlatStyle.Flat, button.FlatStyle)
        End Using
    End Sub

    <Fact>
    Public Sub ApplySkinGivesRegisteredFormsAndControlsTheColourOfTheNewSkinFile()
        Dim other As String = IO.Path.Combine(IO.Path.GetTempPath(), "MyControlEngineOther.xml")
        ' A copy of the skin differing only in the colour, so the new BackColor can only come from
        ' re-reading the file.
        IO.File.WriteAllText(other, IO.File.ReadAllText(SkinPath).Replace("210, 225, 240", "100, 110, 120"))
        Using f As Form = ShownForm()
            Dim label As New Label, group As New GroupBox, panel As New Panel
            f.Controls.AddRange(New Control() {label, group, panel})
            Dim engine As New MyControlEngine.MyControlEngine
            engine.SkinFile = SkinPath
            engine.SkinForm(f.Handle)

            engine.SkinFile = other
            engine.ApplySkin()
            Dim newColour As Color = Color.FromArgb(100, 110, 120)
            For Each c As Control In New Control() {f, label, group, panel}
                SameColor(newColour, c.BackColor)
            Next
        End Using
        IO.File.Delete(other)
    End Sub
End Class
