' Skins a WinForms scroll bar by subclassing its window and painting track, arrows and thumb from
' three skin images over the default drawing. The constructor reads the arrow size for the
' orientation from system metrics and hooks the control's Scroll and mouse events and its parent's
' Paint. Only then does it assign the handle, so WndProc starts receiving messages. WndProc lets
' the base handler run first, then calls DrawScroll on paint, reflected scroll, hit-test,
' mouse-move and button-up messages. DrawScroll rereads the bar geometry each time and picks
' frames from enabled state, cursor position and left-button state; Dispose ends the subclassing
' and detaches the handlers.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Drawing.Drawing2D

Public Class CScrollBar
    Inherits NativeWindow
    Implements IDisposable

    Private _HwndMy As IntPtr = IntPtr.Zero
    Private _ScrollArrowImage As CScrollArrowImage
    Private _ScrollThumbImage As CScrollThumbImage
    Private _ScrollTrackImage As CScrollTrackImage

    Private _Orientation As Orientation
    ''' <summary>
    ''' _CX by _CY is the size of one arrow button, read once in the constructor; later metric
    ''' changes are not picked up.
    ''' </summary>
    Private _CX As Integer
    Private _CY As Integer
    ''' <summary>
    ''' Re-entrancy flag for the WM_PAINT branch of WndProc.
    ''' </summary>
    Private _blnPaint As Boolean = False

    ' winuser.h
    Const OBJID_HSCROLL As Integer = -6
    Const OBJID_VSCROLL As Integer = -5
    ''' <summary>
    ''' A scroll bar control is queried as its own client object, not as a window's built-in scroll
    ''' bar.
    ''' </summary>
    Const OBJID_CLIENT As Integer = -4

    Public Sub New(ByVal HwndMy As IntPtr, _
                   ByVal orientation As Orientation, _
             ByVal ScrollArrowImage As CScrollArrowImage, _
             ByVal ScrollThumbImage As CScrollThumbImage, _
             ByVal ScrollTrackImage As CScrollTrackImage)

        _HwndMy = HwndMy
        _ScrollArrowImage = ScrollArrowImage
        _ScrollThumbImage = ScrollThumbImage
        _ScrollTrackImage = ScrollTrackImage
        _Orientation = orientation

        Select Case _Orientation
            Case System.Windows.Forms.Orientation.Horizontal
                ' For a horizontal bar SM_CXHSCROLL is the arrow width and SM_CYHSCROLL the bar
                ' height. For a vertical bar SM_CXVSCROLL is the bar width and SM_CYVSCROLL the
                ' arrow height, so in both cases _CX by _CY is one arrow box.
                _CX = GetSystemMetrics(SYSTEM_METRIC.SM_CXHSCROLL)
                _CY = GetSystemMetrics(SYSTEM_METRIC.SM_CYHSCROLL)
            Case System.Windows.Forms.Orientation.Vertical
                _CX = GetSystemMetrics(SYSTEM_METRIC.SM_CXVSCROLL)
                _CY = GetSystemMetrics(SYSTEM_METRIC.SM_CYVSCROLL)
        End Select

        ' The handle must belong to a managed ScrollBar. The parent is read once here, so the
        ' Paint handler stays on this parent.
        With DirectCast(Control.FromHandle(_HwndMy), ScrollBar)
            AddHandler .Scroll, AddressOf OnScroll
            AddHandler .MouseEnter, AddressOf OnMouseEnter
            AddHandler .MouseHover, AddressOf OnMouseHover
            AddHandler .MouseLeave, AddressOf OnMouseLeave
            Dim c As Control = .Parent
            If c IsNot Nothing Then
                AddHandler c.Paint, AddressOf OnParentPaint
            End If
        End With

        ' Subclassing comes last, after the handlers are in place; from here on WndProc sees the
        ' bar's messages.
        Me.AssignHandle(_HwndMy)
    End Sub

    Private Sub OnScroll(ByVal sender As Object, e As System.Windows.Forms.ScrollEventArgs)
        ' Invalidating and updating at once redraws the thumb at its new position while it is
        ' dragged.
        invalidateWindow(False)
    End Sub
    Private Sub OnMouseEnter(ByVal sender As Object, e As System.EventArgs)
        DrawScroll()
    End Sub
    Private Sub OnMouseHover(ByVal sender As Object, e As System.EventArgs)
        DrawScroll()
    End Sub
    Private Sub OnParentPaint(ByVal sender As Object, e As System.Windows.Forms.PaintEventArgs)
        ' UpdateWindow sends the bar an immediate WM_PAINT if it has an invalid region, so the
        ' skin is drawn again after the parent repaints.
        UpdateWindow(_HwndMy)
    End Sub
    Private Sub OnMouseLeave(ByVal sender As Object, e As System.EventArgs)
        DrawScroll()
    End Sub
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The system drawing runs first and DrawScroll paints over it; the other order would let
        ' the default look cover the skin.
        MyBase.WndProc(m)
        Select Case m.Msg
            Case &HF ' WM_PAINT
                ' _blnPaint stops a nested WM_PAINT arriving during DrawScroll from drawing again.
                ' Such a nested message has already been to the base handler above.
                If Not _blnPaint Then
                    _blnPaint = True
                    ' DrawScroll draws through its own Graphics from the handle, not through the
                    ' paint DC.
                    DrawScroll()
                    _blnPaint = False
                    ' Then while scrolling, it will be shake
                    ' 1 is much better than 0
                    m.Result = New IntPtr(1)
                End If
            ' After drawing, the internal-paint request queues a further WM_PAINT, so the skin is
            ' drawn again once the control's own scroll update is done.
            Case &H2115 ' OCM_VSCROLL
                DrawScroll()
                invalidateWindow(True)
            Case &H2114 ' OCM_HSCROLL
                DrawScroll()
                invalidateWindow(True)

            ' These messages arrive as the cursor moves, keeping hover frames current, and
            ' button-up brings a pressed arrow back to its normal frame.
            Case &H84, _
            &H202 ' WM_NCHITTEST, WM_LBUTTONUP
                DrawScroll()
            Case &H200 ' WM_MOUSEMOVE 
                DrawScroll()
        End Select
    End Sub

    ''' <summary>
    ''' 自定义滚动条
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawScroll()
        Dim rcWindow As RECT

        Dim psbi As New SCROLLBARINFO
        Dim si As New SCROLLINFO

        ' cbSize must hold the structure size before the call, or GetScrollBarInfo fails.
        psbi.cbSize = Marshal.SizeOf(psbi)
        si.cbSize = Marshal.SizeOf(si)

        ' A zero result means failure: nothing is drawn and the default look from the base handler
        ' stays.
        If Not GetScrollBarInfo(_HwndMy, OBJID_CLIENT, psbi) = 0 Then '-4
            rcWindow = psbi.rcScrollBar
            ' rcScrollBar is in screen coordinates; shifting by its own left and top moves it to
            ' the origin. For example, (300,120)-(317,420) becomes (0,0)-(17,300), giving 17 by
            ' 300 bounds.
            OffsetRect(rcWindow, -rcWindow.left, -rcWindow.top)

            Dim scrollbarBounds As New Rectangle(rcWindow.left, rcWindow.top, _
                                            rcWindow.right - rcWindow.left, _
                                            rcWindow.bottom - rcWindow.top)

            ' This Graphics is disposed at the end of each enabled and disabled branch below.
            Dim g As Graphics = Graphics.FromHwnd(_HwndMy)
            Dim thumbsize As Integer = 0

            ' Vertical arrow frames: up uses 1 away from the cursor, 2 under it, 3 under it while
            ' the left button is down (GetKeyState(1) negative), 4 disabled. Down uses 5 to 8 in
            ' the same order. The track uses 1 when enabled and 4 when disabled.
            If _Orientation = Orientation.Vertical Then
                Dim hitTest As Point = Cursor.Position
                ' The cursor must be in the same window-relative space as the arrow rectangles
                ' before Contains is tested.
                hitTest = Me.ScreenToWindow(hitTest)
                Dim ScrollArrowUp As New Rectangle(scrollbarBounds.Left, _
                                             scrollbarBounds.Top, _
                                             _CX, _
                                             _CY)
                ' The down arrow sits one arrow height above the bottom: for a 300-pixel bar and
                ' _CY 17 it starts at y 283.
                Dim ScrollArrowDown As New Rectangle(scrollbarBounds.Left, _
                                             scrollbarBounds.Bottom - _CY, _
                                             _CX, _
                                             _CY)

                ' IsWindowEnabled returns nonzero for an enabled window.
                If Not IsWindowEnabled(_HwndMy) = 0 Then
                    'enable
                    'Track
                    ' 整体背景和大小
                    DrawImage(g, _ScrollTrackImage.Image, _ScrollTrackImage.Count, Math.Min(_ScrollTrackImage.Count, 1), _ScrollTrackImage.stretchMargins, scrollbarBounds)

                    'Up
                    If ScrollArrowUp.Contains(hitTest) Then
                        ' Each requested frame passes through Math.Min with Count, so a short skin
                        ' falls back to its last frame: with Count 2 the pressed request 3 becomes
                        ' 2.
                        If GetKeyState(1) < 0 Then
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 3), _ScrollArrowImage.stretchMargins, ScrollArrowUp)
                        Else
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 2), _ScrollArrowImage.stretchMargins, ScrollArrowUp)
                        End If
                    Else
                        DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 1), _ScrollArrowImage.stretchMargins, ScrollArrowUp)
                    End If

                    'Down
                    If ScrollArrowDown.Contains(hitTest) Then
                        If GetKeyState(1) < 0 Then
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 7), _ScrollArrowImage.stretchMargins, ScrollArrowDown)
                        Else
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 6), _ScrollArrowImage.stretchMargins, ScrollArrowDown)
                        End If
                    Else
                        DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 5), _ScrollArrowImage.stretchMargins, ScrollArrowDown)
                    End If

                    ' 滑块
                    ' xyThumbTop and xyThumbBottom are offsets along the bar, relative to the bar
                    ' itself. Values 40 and 90 give a 50-pixel thumb starting 40 pixels in.
                    thumbsize = psbi.xyThumbBottom - psbi.xyThumbTop
                    ' The thumb starts at xyThumbTop at the bar's left edge and is thumbsize tall,
                    ' with _CY as its width.
                    Dim scrollBounds As New Rectangle(scrollbarBounds.Left, _
                                                           psbi.xyThumbTop, _
                                                           _CY, _
                                                           thumbsize)

                    DrawImage(g, _ScrollThumbImage.Image, _ScrollThumbImage.Count, Math.Min(_ScrollThumbImage.Count, 1), _ScrollThumbImage.stretchMargins, scrollBounds)
                    g.Dispose()
                Else
                    'disabled
                    'Track
                    DrawImage(g, _ScrollTrackImage.Image, _ScrollTrackImage.Count, Math.Min(_ScrollTrackImage.Count, 4), _ScrollTrackImage.stretchMargins, scrollbarBounds)
                    'Up
                    DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 4), _ScrollArrowImage.stretchMargins, ScrollArrowUp)
                    'Down
                    DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 8), _ScrollArrowImage.stretchMargins, ScrollArrowDown)
                    g.Dispose()
                End If

            ElseIf _Orientation = Orientation.Horizontal Then
                Dim hitTest As Point = Cursor.Position
                hitTest = Me.ScreenToWindow(hitTest)
                Dim ScrollArrowLeft As New Rectangle(scrollbarBounds.Left, _
                                             scrollbarBounds.Top, _
                                             _CX, _CY)
                Dim ScrollArrowRight As New Rectangle(scrollbarBounds.Right - _CX, _
                                             scrollbarBounds.Top, _
                                             _CX, _
                                        _CY)

                ' When disabled, the horizontal bar draws the track frame without rotating it and
                ' uses arrow frames 4 and 8, the same as the vertical up and down arrows.
                If Not IsWindowEnabled(_HwndMy) = 0 Then
                    'enable
                    Dim imgTrackLeft As Image = GetImageByIndex(_ScrollTrackImage.Image, _ScrollTrackImage.Count, Math.Min(_ScrollTrackImage.Count, 1))
                    ' The track frame is turned a quarter turn so art drawn for a vertical track
                    ' lies along the horizontal bar. It is then drawn as a single frame (count 1,
                    ' index 1) and disposed right after.
                    imgTrackLeft.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    'Track
                    DrawImage(g, imgTrackLeft, 1, 1, _ScrollTrackImage.stretchMargins, scrollbarBounds)
                    imgTrackLeft.Dispose()

                    'Left
                    If ScrollArrowLeft.Contains(hitTest) Then
                        ' Horizontal arrows ask for frames 9 to 11 on the left and 13 to 15 on the
                        ' right; with an 8-frame skin every one of them is capped to frame 8.
                        If GetKeyState(1) < 0 Then
                            '# 11
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 11), _ScrollArrowImage.stretchMargins, ScrollArrowLeft)
                        Else
                            '# 10
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 10), _ScrollArrowImage.stretchMargins, ScrollArrowLeft)
                        End If
                    Else
                        '# 9
                        DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 9), _ScrollArrowImage.stretchMargins, ScrollArrowLeft)
                    End If

                    'Right
                    If ScrollArrowRight.Contains(hitTest) Then
                        If GetKeyState(1) < 0 Then
                            '# 15
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 15), _ScrollArrowImage.stretchMargins, ScrollArrowRight)
                        Else
                            '# 14
                            DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 14), _ScrollArrowImage.stretchMargins, ScrollArrowRight)
                        End If
                    Else
                        '# 13
                        DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 13), _ScrollArrowImage.stretchMargins, ScrollArrowRight)
                    End If

                    ' 滑块
                    thumbsize = psbi.xyThumbBottom - psbi.xyThumbTop

                    ' X1 位置不同而已
                    Dim scrollBound As New Rectangle(psbi.xyThumbTop, _
                                                           scrollbarBounds.Top, _
                                                           thumbsize - 1, _CY)

                    '旋转图像
                    Dim imgThumbL As Image = GetImageByIndex(_ScrollThumbImage.Image, _ScrollThumbImage.Count, Math.Min(_ScrollThumbImage.Count, 1))
                    ' The frame is fetched only for its size: a blank bitmap that size is made and
                    ' the frame image is freed.
                    Dim bmp As New Bitmap(imgThumbL.Width, imgThumbL.Height)
                    imgThumbL.Dispose()
                    imgThumbL = Nothing
                    Dim g2 As Graphics = Graphics.FromImage(bmp)
                    ' The thumb frame is drawn into the blank bitmap with zero margins so it fills
                    ' it, then rotated and flipped so its long side runs horizontally.
                    DrawImage(g2, _ScrollThumbImage.Image, _ScrollThumbImage.Count, Math.Min(_ScrollThumbImage.Count, 1), New Padding(0, 0, 0, 0), New Rectangle(0, 0, bmp.Width, bmp.Height))
                    g2.Dispose()
                    bmp.RotateFlip(RotateFlipType.Rotate90FlipX)
                    ' Rotate90FlipX swaps the image's axes, so the margins swap as well: Left
                    ' takes Top, Top takes Left, Right takes Bottom and Bottom takes Right.
                    ' Margins L2 T5 R2 B5 become L5 T2 R5 B2.
                    DrawImage(g, bmp, 1, 1, New Padding(_ScrollThumbImage.stretchMargins.Top, _ScrollThumbImage.stretchMargins.Left, _ScrollThumbImage.stretchMargins.Bottom, _ScrollThumbImage.stretchMargins.Right), scrollBound)
                    bmp.Dispose()
                    g.Dispose()
                Else
                    'disabled
                    'Track
                    DrawImage(g, _ScrollTrackImage.Image, _ScrollTrackImage.Count, Math.Min(_ScrollTrackImage.Count, 4), _ScrollTrackImage.stretchMargins, scrollbarBounds)
                    'Left
                    DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 4), _ScrollArrowImage.stretchMargins, ScrollArrowLeft)
                    'Right
                    DrawImage(g, _ScrollArrowImage.Image, _ScrollArrowImage.Count, Math.Min(_ScrollArrowImage.Count, 8), _ScrollArrowImage.stretchMargins, ScrollArrowRight)
                    g.Dispose()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Subtracts the window's screen origin: a cursor at (310,130) with the window at (300,120)
    ''' gives (10,10), the frame the arrow rectangles use.
    ''' </summary>
    Private Function ScreenToWindow(ByVal screenPoint As Drawing.Point) As Drawing.Point
        Dim windowRect As RECT
        GetWindowRect(_HwndMy, windowRect)
        Return New Drawing.Point(screenPoint.X - windowRect.left, _
                                screenPoint.Y - windowRect.top)
    End Function
    Private Function WindowToScreen(ByVal windowPoint As Drawing.Point) As Drawing.Point
        Dim windowRect As RECT
        GetWindowRect(_HwndMy, windowRect)
        Return New Drawing.Point(windowRect.left + windowPoint.X, _
                                        windowRect.top + windowPoint.Y)
    End Function

    ''' <summary>
    ''' True is passed after reflected scroll messages and False after the Scroll event.
    ''' </summary>
    Private Sub invalidateWindow(ByVal messaged As Boolean)
        If messaged = True Then
            ' RDW_INTERNALPAINT
            RedrawWindow(_HwndMy, IntPtr.Zero, IntPtr.Zero, &H2UI)
        Else
            ' RDW_UPDATENOW Or RDW_INVALIDATE
            RedrawWindow(_HwndMy, IntPtr.Zero, IntPtr.Zero, &H101UI)
        End If
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 検出する冗長な呼び出し

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Releasing the handle first ends the subclassing, so WndProc gets no more
                ' messages while the handlers are removed.
                Me.ReleaseHandle()
                ' TryCast gives Nothing when no managed control has the handle any more, and then
                ' only the handle is released. The Paint handler is removed from the current
                ' parent.
                Dim bar As ScrollBar = TryCast(Control.FromHandle(_HwndMy), ScrollBar)
                If bar IsNot Nothing Then
                    RemoveHandler bar.Scroll, AddressOf OnScroll
                    RemoveHandler bar.MouseEnter, AddressOf OnMouseEnter
                    RemoveHandler bar.MouseHover, AddressOf OnMouseHover
                    RemoveHandler bar.MouseLeave, AddressOf OnMouseLeave
                    If bar.Parent IsNot Nothing Then RemoveHandler bar.Parent.Paint, AddressOf OnParentPaint
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so any later Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' After an explicit Dispose, no finalization runs for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
