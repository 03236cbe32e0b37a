Public Class FrameTests
    <Fact>
    Public Sub ASkinnedFormShowsTheCaptionAndBorderFramesOnTheScreen()
        Using f As Form = ShownForm()
            Dim engine As New MyControlEngine.MyControlEngine
            engine.SkinFile = SkinPath
            engine.SkinForm(f.Handle)
            Pump()

            Dim r As New DrawUtil.RECT
            DrawUtil.GetWindowRect(f.Handle, r)
            SameColor(FrameColor(engine.FrameCaption.Image, 1, 1), ScreenPixel(r.left + 100, r.top + 15))
            SameColor(FrameColor(engine.FrameLeft.Image, 1, 1), ScreenPixel(r.left + 1, r.top + 100))
            SameColor(FrameColor(engine.CloseButton.Image, 4, 1), ScreenPixel(r.right - 5 - 9, r.top + 5 + 8))
            SameColor(f.BackColor, ScreenPixel(r.left + 100, r.top + 100))
        End Using
    End Sub
End Class
