Imports System.Reflection

Public Class WrapperTests
    ''' <summary>
    ''' Reads a private instance field of the engine by name and calls ContainsKey on it late-bound
    ''' with the control's handle, so each such field is a collection keyed by window handle. A
    ''' wrong field name makes GetField return Nothing and the call end in an exception, not False.
    ''' </summary>
    Private Shared Function Registered(ByVal engine As MyControlEngine.MyControlEngine, ByVal field As String, ByVal ctl As Control) As Boolean
        Return GetType(MyControlEngine.MyControlEngine).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(engine).ContainsKey(ctl.Handle)
    End Function

    ''' <summary>
    ''' An engine with the shipped skin loaded, ready for SkinForm.
    ''' </summary>
    Private Shared Function SkinnedEngine() As MyControlEngine.MyControlEngine
        Dim engine As New MyControlEngine.MyControlEngine
        engine.SkinFile = SkinPath
        Return engine
    End Function

    <Fact>
    Public Sub SkinFormRegistersOneControlOfEachKind()
        Using f As Form = ShownForm()
            Dim tabs As New TabControl
            tabs.TabPages.Add("page")
            Dim strip As New ToolStrip, stripCombo As New ToolStripComboBox
            ' A ToolStripComboBox hosts a ComboBox through its Control property, which the engine
            ' registers under its own field.
            strip.Items.Add(stripCombo)
            ' Each key is the private field of MyControlEngine that must hold the control's handle
            ' after SkinForm.
            Dim kinds As New Dictionary(Of String, Control) From {
                {"_OButton", New Button}, {"_OCheckBox", New CheckBox}, {"_ORadioButton", New RadioButton}, {"_OTabControl", tabs},
                {"_OComboBox", New ComboBox}, {"_ODateTimePicker", New DateTimePicker}, {"_OProgressBar", New ProgressBar},
                {"_OListView", New ListView}, {"_ONumericUpDown", New NumericUpDown}, {"_OTreeView", New TreeView},
                {"_OMenuStrip", New MenuStrip}, {"_ODataGridView", New DataGridView}, {"_OCheckedListBox", New CheckedListBox},
                {"_OToolStrip", strip}, {"_OScrollBar", New VScrollBar}, {"_OPanel", New Panel}, {"_OGroupBox", New GroupBox}, {"_OLabel", New Label}}
            For Each ctl As Control In kinds.Values
                f.Controls.Add(ctl)
            Next
            ' These three are added after the loop because they are not direct children of the
            ' form: the page lives in tabs, the combo inside strip, and the form is registered
            ' itself.
            kinds.Add("_OTabPage", tabs.TabPages(0))
            kinds.Add("_OToolStripComboBoxControl", stripCombo.Control)
            kinds.Add("_OForm", f)
            Dim engine As MyControlEngine.MyControlEngine = SkinnedEngine()
            engine.SkinForm(f.Handle)
            ' Pumping lets any messages raised by skinning be handled before the fields are read.
            Pump()

            For Each kind As KeyValuePair(Of String, Control) In kinds
                ' The key is the failure message, so a miss names the field.
                Assert.True(Registered(engine, kind.Key, kind.Value), kind.Key)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AComboBoxAddedAgainToASkinnedPanelStaysRegistered()
        Using f As Form = ShownForm()
            Dim panel As New Panel With {.Size = New Size(200, 100)}
            f.Controls.Add(panel)
            Dim engine As MyControlEngine.MyControlEngine = SkinnedEngine()
            engine.SkinForm(f.Handle)
            Dim combo As New ComboBox
            panel.Controls.Add(combo)
            panel.Controls.Remove(combo)
            ' Removing and adding the combo again must leave it registered, whatever removal does
            ' to its entry.
            panel.Controls.Add(combo)
            Assert.True(Registered(engine, "_OComboBox", combo))
        End Using
    End Sub

    <Fact>
    Public Sub ButtonCheckBoxAndRadioButtonPaintTheFrameOfTheirState()
        Using f As Form = ShownForm()
            Dim btn As New Button With {.Location = New Point(10, 40), .Size = New Size(80, 30)}
            Dim chk As New CheckBox With {.Location = New Point(10, 80), .Checked = True}
            Dim radio As New RadioButton With {.Location = New Point(10, 110), .Text = "Radio", .TextAlign = ContentAlignment.MiddleRight}
            f.Controls.AddRange(New Control() {btn, chk, radio})
            Dim engine As MyControlEngine.MyControlEngine = SkinnedEngine()
            engine.SkinForm(f.Handle)
            ' The cursor starts away from every control so the first readings are of non-hover
            ' states.
            Cursor.Position = New Point(0, 0)
            Dim buttons As CButtonImage = engine.ButtonImage, checks As CCheckBoxImage = engine.CheckBoxImage, radios As CRadioButtonImage = engine.RadioButtonImage

            Assert.Equal(FlatStyle.Flat, btn.FlatStyle)
            ' The button strip has 4 frames: 1 normal, 2 under the cursor, 3 while captured as
            ' when pressed, 4 disabled.
            SameColor(FrameColor(buttons.Image, 4, 1), Painted(btn).GetPixel(5, 5))
            Cursor.Position = btn.PointToScreen(New Point(5, 5))
            SameColor(FrameColor(buttons.Image, 4, 2), Painted(btn).GetPixel(5, 5))
            btn.Capture = True
            SameColor(FrameColor(buttons.Image, 4, 3), Painted(btn).GetPixel(5, 5))
            btn.Capture = False
            btn.Enabled = False
            SameColor(FrameColor(buttons.Image, 4, 4), Painted(btn).GetPixel(5, 5))
            Cursor.Position = New Point(0, 0)

            ' The check box strip has 8 frames; checked normal is 5, unchecked normal 1 and
            ' unchecked disabled 4.
            SameColor(FrameColor(checks.Image, 8, 5), Painted(chk).GetPixel(5, 5))
            chk.Checked = False
            SameColor(FrameColor(checks.Image, 8, 1), Painted(chk).GetPixel(5, 5))
            chk.Enabled = False
            SameColor(FrameColor(checks.Image, 8, 4), Painted(chk).GetPixel(5, 5))

            ' The radio strip, also 8 frames, shows frame 2 unchecked here and frame 6 once
            ' checked.
            SameColor(FrameColor(radios.Image, 8, 2), Painted(radio).GetPixel(5, 5))
            radio.Checked = True
            SameColor(FrameColor(radios.Image, 8, 6), Painted(radio).GetPixel(5, 5))
            ' The black label is drawn against the right edge.
            Dim shot As Bitmap = Painted(radio)
            ' Any pixel darker than 0.2 brightness in the rightmost 20 columns counts as the
            ' label.
            Assert.True(Enumerable.Range(shot.Width - 20, 20).Any(Function(x) Enumerable.Range(0, shot.Height).Any(Function(y) shot.GetPixel(x, y).GetBrightness() < 0.2)))
        End Using
    End Sub

    <Fact>
    Public Sub TheOtherWrappersPaintFromTheirStrips()
        Using f As Form = ShownForm()
            Dim combo As New ComboBox With {.Location = New Point(10, 40), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim picker As New DateTimePicker With {.Location = New Point(10, 70), .Width = 160}
            Dim list As New CheckedListBox With {.Location = New Point(10, 100), .Size = New Size(100, 40)}
            list.Items.Add("checked", True)
            Dim lv As New ListView With {.Location = New Point(200, 40), .Size = New Size(150, 80), .View = System.Windows.Forms.View.Details, .CheckBoxes = True}
            lv.Columns.Add("Column", 100)
            lv.Items.Add("item").Checked = True
            Dim grid As New DataGridView With {.Location = New Point(200, 140), .Size = New Size(150, 80)}
            grid.Columns.Add("a", "A")
            f.Controls.AddRange(New Control() {combo, picker, list, lv, grid})
            ' With the cursor away, each wrapper paints its normal-state frame.
            Cursor.Position = New Point(0, 0)
            Dim engine As MyControlEngine.MyControlEngine = SkinnedEngine()
            engine.SkinForm(f.Handle)
            Pump()

            ' Reads the screen pixel under a client point of the control, since these checks look
            ' at what is painted on screen.
            Dim onScreen = Function(c As Control, x As Integer, y As Integer) ScreenPixel(c.PointToScreen(New Point(x, y)).X, c.PointToScreen(New Point(x, y)).Y)
            ' Normal state is frame 4 for the combo box and date picker strips.
            SameColor(FrameColor(engine.ComboBoxImage.Image, 4, 4), onScreen(combo, 2, combo.Height \ 2))
            ' Ten pixels in from the right edge lies inside the arrow area, which has a strip of
            ' its own.
            SameColor(FrameColor(engine.ComboBoxArrowImage.Image, 4, 4), onScreen(combo, combo.Width - 10, combo.Height \ 2))
            SameColor(FrameColor(engine.DateTimePickerArrowImage.Image, 4, 4), onScreen(picker, picker.Width - 10, picker.Height \ 2))
            Dim item As Rectangle = list.GetItemRectangle(0)
            ' The checked list box and the list view both draw their check boxes from frame 5,
            ' checked, of the check box strip.
            SameColor(FrameColor(engine.CheckBoxImage.Image, 8, 5), onScreen(list, item.Left + 6, item.Top + item.Height \ 2))
            Dim row As Rectangle = lv.GetItemRect(0)
            SameColor(FrameColor(engine.CheckBoxImage.Image, 8, 5), onScreen(lv, row.Left + 10, row.Top + 7))
            ' The grid is painted into a bitmap; the header cell just right of the row headers
            ' comes from frame 1 of the list view strip.
            SameColor(FrameColor(engine.ListViewImage.Image, 4, 1), Painted(grid).GetPixel(grid.RowHeadersWidth + 10, grid.ColumnHeadersHeight \ 2))
        End Using
    End Sub

    <Fact>
    Public Sub ASkinnedMenuStripPaintsItsItemsFromTheButtonStrip()
        Using f As Form = ShownForm()
            ' Undocked with fixed sizes for the strip and its item, so the item's bounds and the
            ' empty area at x 250 are known.
            Dim menu As New MenuStrip With {.Dock = DockStyle.None, .AutoSize = False, .Location = New Point(0, 40), .Size = New Size(300, 24)}
            menu.Items.Add(New ToolStripMenuItem("Item") With {.AutoSize = False, .Size = New Size(80, 20)})
            f.Controls.Add(menu)
            Dim engine As MyControlEngine.MyControlEngine = SkinnedEngine()
            engine.SkinForm(f.Handle)

            ' SkinForm gives the menu strip the engine's clsDisMainMenuRender.
            Assert.IsType(Of MyControlEngine.MyControlEngine.clsDisMainMenuRender)(menu.Renderer)
            Dim shot As Bitmap = Painted(menu)
            Dim item As Rectangle = menu.Items(0).Bounds
            ' The item is painted from button frame 1 and the empty strip beyond it from frame 4.
            SameColor(FrameColor(engine.ButtonImage.Image, 4, 1), shot.GetPixel(item.Left + 3, item.Top + item.Height \ 2))
            SameColor(FrameColor(engine.ButtonImage.Image, 4, 4), shot.GetPixel(250, 12))
        End Using
    End Sub

    <Fact>
    Public Sub TheColourRendererOfForm3PaintsItsGradient()
        ' No engine is created here: Form3's own menu strip already uses clsDisMainMenuRender.
        Using f As New Form3
            f.Show()
            Pump()
            Dim menu As MenuStrip = f.MainMenuStrip
            Assert.IsType(Of MyControlEngine.MyControlEngine.clsDisMainMenuRender)(menu.Renderer)
            Dim shot As Bitmap = Painted(menu)
            ' Samples near the right end, 3 px from the top and bottom, so both lie on the strip's
            ' background.
            Dim top As Color = shot.GetPixel(menu.Width - 20, 3), bottom As Color = shot.GetPixel(menu.Width - 20, menu.Height - 4)
            ' DarkGray at the top blends down to WhiteSmoke.
            Assert.True(top.R < bottom.R AndAlso Math.Abs(top.R - Color.DarkGray.R) < 20, top.ToString() & " " & bottom.ToString())
        End Using
    End Sub
End Class
