''' <summary>
''' Checks the drawing helpers against bitmaps whose every pixel is known. Strip builds a
''' three-frame image for DrawImage and GetImageByIndex to cut up, and single result pixels are
''' compared with the Borders and Centres colours. TextBounds draws one glyph and measures its
''' opaque box to check alignment, and a form with a nested panel checks the handle order of
''' GetChildWindows. Color.Empty marks a pixel still at the zero ARGB of a new bitmap.
''' </summary>
Public Class DrawUtilTests
    ''' <summary>
    ''' A strip of three 6 x 6 frames; frame k has a 2 px border of one colour and a centre of another.
    ''' </summary>
    Private Shared ReadOnly Borders() As Color = {Color.Red, Color.Lime, Color.Blue}
    ''' <summary>
    ''' Index k of both arrays colours the frame at x = 6k to 6k + 5, and DrawUtil counts frames
    ''' from 1, so frame index 2 uses Borders(1) and Centres(1).
    ''' </summary>
    Private Shared ReadOnly Centres() As Color = {Color.Yellow, Color.Magenta, Color.Cyan}

    Private Shared Function Strip() As Bitmap
        Dim b As New Bitmap(18, 6)
        For x As Integer = 0 To 17
            For y As Integer = 0 To 5
                ' k picks the frame and fx the column inside it: x = 9 gives k = 1, fx = 3.
                Dim k As Integer = x \ 6, fx As Integer = x Mod 6
                Dim inside As Boolean = fx >= 2 AndAlso fx < 4 AndAlso y >= 2 AndAlso y < 4
                b.SetPixel(x, y, If(inside, Centres(k), Borders(k)))
            Next
        Next
        Return b
    End Function

    <Fact>
    Public Sub DrawImageDrawsTheChosenFrameWithItsMarginsKeptAndTheMiddleStretched()
        Using target As New Bitmap(30, 20), g As Graphics = Graphics.FromImage(target)
            ' Frame 2 goes into x 5 to 24: columns 5, 6 and 23, 24 and rows 0, 1 and 18, 19 keep
            ' the 2 px border, and the 2 px centre stretches over columns 7 to 22 and rows 2 to
            ' 17.
            DrawUtil.DrawImage(g, Strip(), 3, 2, New Padding(2), New Rectangle(5, 0, 20, 20))
            SameColor(Color.Empty, target.GetPixel(4, 10))
            SameColor(Borders(1), target.GetPixel(5, 10))
            SameColor(Borders(1), target.GetPixel(6, 10))
            SameColor(Centres(1), target.GetPixel(7, 10))
            SameColor(Centres(1), target.GetPixel(22, 17))
            SameColor(Borders(1), target.GetPixel(23, 10))
            SameColor(Borders(1), target.GetPixel(15, 18))
            ' Column 25 is the first past the destination's right edge (5 + 20), so nothing may
            ' spill there.
            SameColor(Color.Empty, target.GetPixel(25, 10))
        End Using
    End Sub

    <Fact>
    Public Sub DrawImageDrawsNothingForCountOrIndexZeroOrNoImage()
        Using target As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(target)
            ' Index 0 (frames count from 1), a zero count and a missing image must each draw
            ' nothing and not throw.
            DrawUtil.DrawImage(g, Strip(), 0, 0, Padding.Empty, New Rectangle(0, 0, 10, 10))
            DrawUtil.DrawImage(g, Strip(), 3, 0, Padding.Empty, New Rectangle(0, 0, 10, 10))
            DrawUtil.DrawImage(g, Nothing, 3, 1, Padding.Empty, New Rectangle(0, 0, 10, 10))
            SameColor(Color.Empty, target.GetPixel(5, 5))
        End Using
    End Sub

    <Fact>
    Public Sub GetImageByIndexCutsOutOneFrame()
        Dim frame As Bitmap = DirectCast(DrawUtil.GetImageByIndex(Strip(), 3, 3), Bitmap)
        Assert.Equal(New Size(6, 6), frame.Size)
        SameColor(Borders(2), frame.GetPixel(0, 0))
        SameColor(Centres(2), frame.GetPixel(3, 3))
    End Sub

    ''' <summary>
    ''' The bounds of the dark pixels the text left in a 60 x 60 bitmap.
    ''' </summary>
    Private Shared Function TextBounds(ByVal align As ContentAlignment) As Rectangle
        Using target As New Bitmap(60, 60), g As Graphics = Graphics.FromImage(target)
            DrawUtil.DrawText(g, New Rectangle(0, 0, 60, 60), "X", SystemFonts.DefaultFont, Color.Black, New StringFormat(), align)
            Dim left As Integer = 60, top As Integer = 60, right As Integer = -1, bottom As Integer = -1
            For x As Integer = 0 To 59
                For y As Integer = 0 To 59
                    ' The new bitmap is fully transparent, so alpha above half marks text and
                    ' skips faint antialiased edges.
                    If target.GetPixel(x, y).A > 128 Then
                        left = Math.Min(left, x) : top = Math.Min(top, y)
                        right = Math.Max(right, x) : bottom = Math.Max(bottom, y)
                    End If
                Next
            Next
            ' Right and bottom hold the last dark pixels, so one is added to make them exclusive
            ' edges.
            Return Rectangle.FromLTRB(left, top, right + 1, bottom + 1)
        End Using
    End Function

    <Fact>
    Public Sub DrawTextPlacesTheTextByItsAlignment()
        Dim topLeft As Rectangle = TextBounds(ContentAlignment.TopLeft)
        Dim middleCenter As Rectangle = TextBounds(ContentAlignment.MiddleCenter)
        Dim bottomRight As Rectangle = TextBounds(ContentAlignment.BottomRight)
        Assert.True(topLeft.Right < 20 AndAlso topLeft.Bottom < 20, topLeft.ToString())
        Assert.True(middleCenter.Left > 20 AndAlso middleCenter.Right < 40 AndAlso middleCenter.Top > 15 AndAlso middleCenter.Bottom < 45, middleCenter.ToString())
        Assert.True(bottomRight.Left > 40 AndAlso bottomRight.Top > 40, bottomRight.ToString())
    End Sub

    <Fact>
    Public Sub GetChildWindowsListsEveryDescendantDepthFirst()
        Using f As New Form
            Dim panel As New Panel, inner As New Button, label As New Label
            panel.Controls.Add(inner)
            f.Controls.Add(panel)
            f.Controls.Add(label)
            ' Reading Handle creates each window; the expected order puts the panel's child right
            ' after the panel and before its next sibling.
            Assert.Equal(New IntPtr() {panel.Handle, inner.Handle, label.Handle}, DrawUtil.GetChildWindows(f.Handle).ToArray())
        End Using
    End Sub
End Class
