''' <summary>
''' Skins a shown form, forces a fresh layout, then reads screen pixels: the caption, left border
''' and close button must show the centres of their strips' frames, and the client area must show
''' the form's BackColor.
''' </summary>
Public Class FrameTests
    <Fact>
    Public Sub ASkinnedFormShowsTheCaptionAndBorderFramesOnTheScreen()
        Using f As Form = ShownForm()
            Dim engine As New MyControlEngine.MyControlEngine
            engine.SkinFile = SkinPath
            engine.SkinForm(f.Handle)
            ' A resize makes the host lay out the skinned frame afresh, as a move or resize does on Windows.
            f.Width += 1
            Pump()

            Dim r As New DrawUtil.RECT
            DrawUtil.GetWindowRect(f.Handle, r)
            Dim client As Point = f.PointToScreen(Point.Empty)
            ' The client origin must sit inside a caption and border, so the skinned frame has
            ' taken non-client space.
            Assert.True(client.Y > r.top + 15 AndAlso client.X > r.left + 1)
            SameColor(FrameColor(engine.FrameCaption.Image, 1, 1), ScreenPixel(r.left + 100, r.top + 15))
            SameColor(FrameColor(engine.FrameLeft.Image, 1, 1), ScreenPixel(r.left + 1, r.top + 100))
            SameColor(FrameColor(engine.CloseButton.Image, 4, 1), ScreenPixel(r.right - 5 - 9, r.top + 5 + 8))
            SameColor(f.BackColor, ScreenPixel(client.X + 100, client.Y + 100))
        End Using
    End Sub
End Class
