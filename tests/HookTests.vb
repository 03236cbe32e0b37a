''' <summary>
''' Calls the engine's CBT hook directly with activate and create codes. An activated form takes the
''' skin's background colour, and a window reported as a Button paints its normal button frame. Once
''' EndEngine has run, activation changes nothing.
''' </summary>
Public Class HookTests
    <Fact>
    Public Sub StartEngineSkinsActivatedFormsAndDialogButtonsUntilEndEngine()
        Using f As Form = ShownForm()
            Dim button As New Control With {.Location = New Point(20, 60), .Size = New Size(80, 30)}
            f.Controls.Add(button)
            Dim engine As New CMySkinEngine
            engine.SkinFile = SkinPath
            engine.StartEngine()

            CallCbtHook(HCBT_ACTIVATE, f.Handle, "WindowsForms10.Window.8.app")
            SameColor(Color.FromArgb(210, 225, 240), f.BackColor)

            ' The cursor is moved off the button so it paints frame 1, the normal state, not
            ' hover.
            Cursor.Position = New Point(0, 0)
            CallCbtHook(HCBT_CREATEWND, button.Handle, "Button")
            button.Refresh()
            Pump()
            Dim centre As Point = button.PointToScreen(New Point(40, 15))
            Dim skin As New MyControlEngine.MyControlEngine With {.SkinFile = SkinPath}
            skin.LoadSkinImage()
            SameColor(FrameColor(skin.ButtonImage.Image, 4, 1), ScreenPixel(centre.X, centre.Y))

            engine.EndEngine()
            ' A second EndEngine must be harmless.
            engine.EndEngine()
            Using later As Form = ShownForm()
                Dim before As Color = later.BackColor
                CallCbtHook(HCBT_ACTIVATE, later.Handle, "WindowsForms10.Window.8.app")
                SameColor(before, later.BackColor)
            End Using
        End Using
    End Sub
End Class
