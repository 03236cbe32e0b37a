' Gives a WinForms window a skinned frame by subclassing its handle as a NativeWindow and painting
' the caption, borders, icon, title and min/max/close buttons itself. SkinWindow attaches to the
' handle once the frame and button images and StyleColor are assigned. WndProc then intercepts the
' non-client messages. WM_NCCALCSIZE makes the client rectangle cover the whole window, and
' WM_NCPAINT and WM_NCACTIVATE repaint through a memory bitmap in PaintNonClientArea.
' OnNonClientAreaPaint lays out the recMin/recMax/recCls rectangles that hit testing, hover
' drawing and clicks all read. Presses are tracked across WM_NCHITTEST, WM_NCLBUTTONDOWN and
' WM_NCLBUTTONUP through _eLastButtonHit, and a 100 ms timer repaints while the cursor hovers a
' button.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Public Class CForm
    Inherits NativeWindow

#Region "常量"

    ''' <summary>
    ''' Window message codes that WndProc dispatches on, plus WM_GETICON, which is sent to read the
    ''' caption icon, and the WM_MOUSEFIRST..WM_MOUSELAST range that DepressButton pulls from the
    ''' queue.
    ''' </summary>
    Private Const WM_SETTEXT As Integer = &HC
    Private Const WM_ERASEBKGND As Integer = &H14
    Private Const WM_SETCURSOR As Integer = &H20
    Private Const WM_GETMINMAXINFO As Integer = &H24
    Private Const WM_WINDOWPOSCHANGED As Integer = &H47
    Private Const WM_GETICON As Integer = &H7F
    Private Const WM_NCCALCSIZE As Integer = &H83
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_NCACTIVATE As Integer = &H86
    Private Const WM_NCMOUSEMOVE As Integer = &HA0
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_NCLBUTTONUP As Integer = &HA2
    Private Const WM_NCLBUTTONDBLCLK As Integer = &HA3
    Private Const WM_NCRBUTTONDOWN As Integer = &HA4
    Private Const WM_NCRBUTTONUP As Integer = &HA5
    Private Const WM_NCRBUTTONDBLCLK As Integer = &HA6
    Private Const WM_NCUAHDRAWCAPTION As Integer = &HAE
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const WM_TIMER As Integer = &H113
    Private Const WM_MOUSEFIRST As Integer = &H200
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_MOUSELAST As Integer = &H20D
    Private Const WM_NCMOUSELEAVE As Integer = &H2A2

    ''' <summary>
    ''' WM_SYSCOMMAND commands posted or sent when a skinned caption button is released over itself.
    ''' </summary>
    Private Const SC_MINIMIZE As Integer = &HF020
    Private Const SC_MAXIMIZE As Integer = &HF030
    Private Const SC_CLOSE As Integer = &HF060
    Private Const SC_RESTORE As Integer = &HF120

    ''' <summary>
    ''' Hit-test codes returned for WM_NCHITTEST by OnNonClientAreaHitTest; hitTest uses the
    ''' matching HIT_CONSTANTS members instead.
    ''' </summary>
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2
    Private Const HTSYSMENU As Integer = 3
    Private Const HTMINBUTTON As Integer = 8
    Private Const HTMAXBUTTON As Integer = 9
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17
    Private Const HTBORDER As Integer = 18
    Private Const HTCLOSE As Integer = 20

    ''' <summary>
    ''' Virtual-key codes passed to GetKeyState in leftKeyPressed.
    ''' </summary>
    Private Const VK_LBUTTON As Integer = 1
    Private Const VK_RBUTTON As Integer = 2

    ''' <summary>
    ''' GetDCEx flags; DCX_WINDOW gives a DC for the whole window including the frame, so drawing
    ''' coordinates start at the window's top-left corner, like the rec* rectangles.
    ''' </summary>
    Private Const DCX_WINDOW As Integer = &H1
    Private Const DCX_CACHE As Integer = &H2
    Private Const DCX_CLIPSIBLINGS As Integer = &H10
    Private Const DCX_INTERSECTRGN As Integer = &H80

    ''' <summary>
    ''' RedrawWindow flags used together in InvalidWindow; RDW_FRAME makes the frame repaint through
    ''' WM_NCPAINT, and RDW_UPDATENOW does so before RedrawWindow returns.
    ''' </summary>
    Private Const RDW_INVALIDATE As Integer = &H1
    Private Const RDW_INTERNALPAINT As Integer = &H4
    Private Const RDW_UPDATENOW As Integer = &H100
    Private Const RDW_FRAME As Integer = &H400

    ''' <summary>
    ''' TrackMouseEvent flags; TME_NONCLIENT asks for WM_NCMOUSELEAVE rather than the client-area
    ''' leave message.
    ''' </summary>
    Private Const TME_HOVER As Integer = &H1
    Private Const TME_LEAVE As Integer = &H2
    Private Const TME_NONCLIENT As Integer = &H10

    ''' <summary>
    ''' Timer id passed to SetTimer and KillTimer for the hover repaint timer. PeekMessageRemove is
    ''' the remove flag for PeekMessage, so each peeked mouse message is taken off the queue.
    ''' </summary>
    Private Const TIMER_REDRAW As Integer = 66
    Private Const PeekMessageRemove As Integer = 1

#End Region

#Region "类变量"

    ''' <summary>
    ''' Handle of the window being skinned; every paint, hit test and coordinate conversion is
    ''' relative to its window rectangle.
    ''' </summary>
    Private _HwndParent As IntPtr
    ''' <summary>
    ''' When True, the window may have no Form behind it. SkinWindow then hooks no Control events
    ''' and no hover timer runs; with no Form present, only the close button gets a size.
    ''' </summary>
    Private _IsDialog As Boolean

    ''' <summary>
    ''' Image sources for the frame pieces and caption buttons. They must be set before the first
    ''' non-client paint, because OnNonClientAreaPaint and DrawButton read Image, Count and
    ''' stretchMargins from each of them without checks.
    ''' </summary>
    Private _FrameCaption As CFrameCaption
    Private _FrameLeft As CFrameLeft
    Private _FrameRight As CFrameRight
    Private _FrameBottom As CFrameBottom
    Private _CloseButton As CCloseButton
    Private _MinButton As CMinButton
    Private _MaxButton As CMaxButton
    Private _RestoreButton As CRestoreButton

    ''' <summary>
    ''' SkinWindow reads WindowBKColor from it for a non-dialog window, so it must be assigned
    ''' before that call.
    ''' </summary>
    Private _StyleColor As CStyleColor

    ''' <summary>
    ''' Result placed in m.Result wherever a message is consumed here and not passed on.
    ''' </summary>
    Private msg_success As IntPtr

#End Region

#Region "属性"

    ''' <summary>
    ''' Only stores the handle and the mode; nothing is hooked until SkinWindow is called.
    ''' </summary>
    Public Sub New(ByVal HwndParent As IntPtr, ByVal IsDialog As Boolean)
        _HwndParent = HwndParent
        _IsDialog = IsDialog
    End Sub

    ''' <summary>
    ''' The order matters. The Control events are attached before BackColor is set, so the change
    ''' already triggers OnBackColorChanged. AssignHandle then routes the window's messages into
    ''' WndProc, and InvalidWindow forces a frame repaint so the skin replaces the system frame at
    ''' once.
    ''' </summary>
    Public Sub SkinWindow()
        If Not _IsDialog Then
            With Control.FromHandle(_HwndParent)
                AddHandler .BackColorChanged, AddressOf OnBackColorChanged
                AddHandler .HandleDestroyed, AddressOf OnHandleDestroyed
                .BackColor = StyleColor.WindowBKColor
            End With
        End If
        Me.AssignHandle(_HwndParent)

        InvalidWindow(_HwndParent)
    End Sub

    ''' <summary>
    ''' Lets the window go with its control, as Windows does at WM_NCDESTROY. Mono does not, and a
    ''' message reaching WndProc after the control has let go fails in Control.FromHandle.
    ''' </summary>
    Private Sub OnHandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ReleaseHandle()
    End Sub

    ''' <summary>
    ''' The whole control is invalidated and repainted synchronously with Refresh, so the new colour
    ''' shows at once instead of waiting for the next paint.
    ''' </summary>
    Private Sub OnBackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not _IsDialog Then
            Dim c As Control = Control.FromHandle(_HwndParent)
            c.Invalidate()
            c.Refresh()
        End If
    End Sub

    '窗体边框
    Public Property FrameCaption() As CFrameCaption
        Get
            Return Me._FrameCaption
        End Get
        Set(value As CFrameCaption)
            Me._FrameCaption = value
        End Set
    End Property
    Public Property FrameLeft() As CFrameLeft
        Get
            Return Me._FrameLeft
        End Get
        Set(value As CFrameLeft)
            Me._FrameLeft = value
        End Set
    End Property
    Public Property FrameRight() As CFrameRight
        Get
            Return Me._FrameRight
        End Get
        Set(value As CFrameRight)
            Me._FrameRight = value
        End Set
    End Property
    Public Property FrameBottom() As CFrameBottom
        Get
            Return Me._FrameBottom
        End Get
        Set(value As CFrameBottom)
            Me._FrameBottom = value
        End Set
    End Property
    Public Property CloseButton() As CCloseButton
        Get
            Return Me._CloseButton
        End Get
        Set(value As CCloseButton)
            Me._CloseButton = value
        End Set
    End Property
    Public Property MinButton() As CMinButton
        Get
            Return Me._MinButton
        End Get
        Set(value As CMinButton)
            Me._MinButton = value
        End Set
    End Property
    Public Property MaxButton() As CMaxButton
        Get
            Return Me._MaxButton
        End Get
        Set(value As CMaxButton)
            Me._MaxButton = value
        End Set
    End Property
    Public Property RestoreButton() As CRestoreButton
        Get
            Return Me._RestoreButton
        End Get
        Set(value As CRestoreButton)
            Me._RestoreButton = value
        End Set
    End Property

    Public Property StyleColor() As CStyleColor
        Get
            Return Me._StyleColor
        End Get
        Set(value As CStyleColor)
            Me._StyleColor = value
        End Set
    End Property

#End Region

#Region "审查最大、最小化、关闭窗口"
    ''' <summary>
    ''' Button and icon rectangles in window coordinates, with the origin at the window's top-left
    ''' corner and the frame included. OnNonClientAreaPaint rebuilds the button rectangles, and
    ''' DrawIcon/DrawTitle rebuild the icon one, on every frame paint. Until the first paint they
    ''' are empty, and an empty or zero-sized rectangle never Contains a point, so that button
    ''' cannot be hit.
    ''' </summary>
    Private _recMax As Rectangle
    Private _recMin As Rectangle
    Private _recClose As Rectangle
    Private _recIcon As Rectangle

    Private Property recMax As Rectangle
        Get
            Return Me._recMax
        End Get
        Set(value As Rectangle)
            Me._recMax = value
        End Set
    End Property

    Private Property recMin As Rectangle
        Get
            Return Me._recMin
        End Get
        Set(value As Rectangle)
            Me._recMin = value
        End Set
    End Property

    Private Property recCls As Rectangle
        Get
            Return Me._recClose
        End Get
        Set(value As Rectangle)
            Me._recClose = value
        End Set
    End Property

    Private Property recIcon As Rectangle
        Get
            Return Me._recIcon
        End Get
        Set(value As Rectangle)
            Me._recIcon = value
        End Set
    End Property
#End Region

#Region "按钮计时器"
    ''' <summary>
    ''' Counts WM_TIMER ticks; stopTimer kills the timer only while the count is positive, and then
    ''' resets it to zero.
    ''' </summary>
    Private _buttonTimer As Integer
    ''' <summary>
    ''' Starts a 100 ms timer on the skinned window. Its WM_TIMER ticks reach WndProc, which
    ''' repaints the frame when the cursor leaves a button or moves to another one.
    ''' </summary>
    Private Sub startTimer()
        If (_buttonTimer > 0) Then
            stopTimer()
        End If
        SetTimer(Me._HwndParent, TIMER_REDRAW, 100, IntPtr.Zero)
    End Sub

    Private Sub stopTimer()
        If (_buttonTimer > 0) Then
            KillTimer(Me._HwndParent, TIMER_REDRAW)
            _buttonTimer = 0
        End If
    End Sub
#End Region

#Region "消息处理"

    ''' <summary>
    ''' _eLastWindowHit keeps the code DefWindowProc returned at the last WM_NCHITTEST.
    ''' _eLastButtonHit keeps the skinned button under the cursor, or HTCLIENT, from the last hit
    ''' test, move or press; WM_NCLBUTTONUP acts on it.
    ''' </summary>
    Private _eLastWindowHit As HIT_CONSTANTS
    Private _eLastButtonHit As HIT_CONSTANTS
    ''' <summary>
    ''' When True, every message goes straight to the base procedure, which switches the skin's
    ''' handling off without releasing the handle.
    ''' </summary>
    Public blnUseDefaultWndProc As Boolean

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If blnUseDefaultWndProc Then
            MyBase.WndProc(m)
            Return
        End If
        Select Case (m.Msg)
            Case WM_NCCALCSIZE
                WmNCCalcSize(m)
            Case WM_NCHITTEST
                ' The default code is taken first, so everything other than the three skinned
                ' buttons keeps system behaviour for moving, sizing and the caption.
                _eLastWindowHit = CType(DefWindowProc(m.HWnd, m.Msg, m.WParam, m.LParam), HIT_CONSTANTS)
                _eLastButtonHit = hitTest()
                ' Returning HTCLOSE, HTMAXBUTTON or HTMINBUTTON makes the following non-client
                ' mouse messages carry these codes over the skinned rectangles, instead of
                ' whatever the system frame would report there.
                If _eLastButtonHit = HIT_CONSTANTS.HTCLOSE OrElse _eLastButtonHit = HIT_CONSTANTS.HTMAXBUTTON _
                            OrElse _eLastButtonHit = HIT_CONSTANTS.HTMINBUTTON Then
                    m.Result = CType(_eLastButtonHit, IntPtr)
                Else
                    m.Result = CType(_eLastWindowHit, IntPtr)
                    MyBase.WndProc(m)
                End If
            Case WM_NCLBUTTONDBLCLK
                ' A double-click on the caption toggles between Maximized and Normal here through
                ' the Form instead of the default handling. Outside the caption the message goes
                ' to the base procedure.
                If (mouseButtonsSwitched() AndAlso m.Msg = WM_NCRBUTTONDBLCLK) OrElse _
                            (mouseButtonsSwitched() = False AndAlso m.Msg = WM_NCLBUTTONDBLCLK) Then
                    If _eLastWindowHit = HIT_CONSTANTS.HTCAPTION Then
                        Dim frm As Form = CType(Control.FromHandle(_HwndParent), Form)
                        If frm IsNot Nothing Then
                            If frm.WindowState = FormWindowState.Maximized Then
                                frm.WindowState = FormWindowState.Normal
                            Else
                                frm.WindowState = FormWindowState.Maximized
                            End If
                        End If
                    Else
                        MyBase.WndProc(m)
                    End If
                Else
                    MyBase.WndProc(m)
                End If
            Case WM_NCPAINT
                WmNCPaint(m)
            Case WM_NCACTIVATE
                WmNCActivate(m)
            Case WM_SETTEXT
                WmSetText(m)
            Case WM_NCMOUSEMOVE
                ' Hovering a skinned button repaints the frame right away. For a non-dialog window
                ' it also starts the timer that repaints again once the cursor leaves the button.
                Me._eLastButtonHit = hitTest()
                If Me._eLastButtonHit = HIT_CONSTANTS.HTCLOSE OrElse Me._eLastButtonHit = HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastButtonHit = HIT_CONSTANTS.HTMINBUTTON Then
                    If Me._IsDialog = False Then
                        startTimer()
                    End If
                    InvalidWindow(_HwndParent)
                End If
                WmNcMouseMove(m)
                MyBase.WndProc(m)
            Case WM_TIMER
                ' Each tick re-tests the cursor. Moving to another button, or off all buttons,
                ' stops the timer and repaints so the old hover image is cleared. Staying on the
                ' same button for more than 500 ticks (about 50 s at 100 ms) stops the timer
                ' without repainting.
                Me._buttonTimer += 1
                Dim buttonhit As HIT_CONSTANTS = hitTest()
                If buttonhit = HIT_CONSTANTS.HTCLOSE OrElse buttonhit = HIT_CONSTANTS.HTMAXBUTTON OrElse buttonhit = HIT_CONSTANTS.HTMINBUTTON Then
                    If buttonhit <> _eLastButtonHit Then
                        stopTimer()
                        InvalidWindow(_HwndParent)
                    ElseIf _buttonTimer > 500 Then
                        stopTimer()
                    End If
                Else
                    stopTimer()
                    InvalidWindow(_HwndParent)
                End If
                MyBase.WndProc(m)
            Case WM_NCMOUSELEAVE
                WmNCMouseLeave(m)
            Case WM_NCLBUTTONDOWN
                If (mouseButtonsSwitched() AndAlso m.Msg = WM_NCRBUTTONDOWN) OrElse _
                            (mouseButtonsSwitched() = False AndAlso m.Msg = WM_NCLBUTTONDOWN) Then
                    ' A press on a skinned button draws it pressed and consumes the message, so
                    ' the system never starts its own button tracking; the action waits for
                    ' WM_NCLBUTTONUP. If only the default hit test saw a system button there, the
                    ' frame is just repainted so no system button shows through.
                    Me._eLastButtonHit = hitTest()
                    If Me._eLastButtonHit = HIT_CONSTANTS.HTMINBUTTON Then
                        DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.preesed)
                    ElseIf Me._eLastButtonHit = HIT_CONSTANTS.HTMAXBUTTON Then
                        DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.preesed)
                    ElseIf Me._eLastButtonHit = HIT_CONSTANTS.HTCLOSE Then
                        DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.preesed)
                    End If
                    If Me._eLastButtonHit = HIT_CONSTANTS.HTCLOSE OrElse Me._eLastButtonHit = HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastButtonHit = HIT_CONSTANTS.HTMINBUTTON Then
                        '上面消息已经处理，让此消息空白处理
                        m.Result = Me.msg_success
                    ElseIf Me._eLastWindowHit = HIT_CONSTANTS.HTCLOSE OrElse Me._eLastWindowHit = HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastWindowHit = HIT_CONSTANTS.HTMINBUTTON Then
                        InvalidWindow(_HwndParent)
                    Else
                        MyBase.WndProc(m)
                    End If
                Else
                    MyBase.WndProc(m)
                End If

                ' Repainting after every press redraws all buttons from the current cursor and key
                ' state in OnNonClientAreaPaint.
                InvalidWindow(_HwndParent)
            Case WM_NCLBUTTONUP
                If (mouseButtonsSwitched() AndAlso m.Msg = WM_NCRBUTTONUP) OrElse _
                            (mouseButtonsSwitched() = False AndAlso m.Msg = WM_NCLBUTTONUP) Then
                    ' The action follows the button recorded by the latest hit test, move or
                    ' press. Close and minimize are posted as WM_SYSCOMMAND so they run after this
                    ' message returns. Maximize toggles the Form's WindowState directly.
                    If Me._eLastButtonHit = HIT_CONSTANTS.HTCLOSE Then
                        windowMessage(SC_CLOSE)
                    ElseIf Me._eLastButtonHit = HIT_CONSTANTS.HTMINBUTTON Then
                        windowMessage(SC_MINIMIZE)
                    ElseIf Me._eLastButtonHit = HIT_CONSTANTS.HTMAXBUTTON Then
                        Dim frm As Form = CType(Control.FromHandle(_HwndParent), Form)
                        If frm IsNot Nothing Then
                            If frm.WindowState = FormWindowState.Maximized Then
                                frm.WindowState = FormWindowState.Normal
                            Else
                                frm.WindowState = FormWindowState.Maximized
                            End If
                        End If
                        InvalidWindow(_HwndParent)
                    Else
                        MyBase.WndProc(m)
                    End If
                Else
                    MyBase.WndProc(m)
                End If

                ' Repaints so the released button is drawn again from the current cursor position.
                InvalidWindow(_HwndParent)
            Case WM_NCUAHDRAWCAPTION
                MyBase.WndProc(m)
            Case WM_ERASEBKGND
                WmEraseBkgnd(m)
            Case WM_SYSCOMMAND
                WmSysCommand(m)
            Case WM_WINDOWPOSCHANGED
                WmWindowPosChanged(m)
            Case WM_SETCURSOR
                MyBase.WndProc(m)
                InvalidWindow(m.HWnd)
            Case WM_GETMINMAXINFO
                MyBase.WndProc(m)
                InvalidWindow(m.HWnd)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub


    ''' <summary>
    ''' After the default handling of a move or resize, the control is invalidated so its client
    ''' area is repainted at the new size.
    ''' </summary>
    Private Sub WmWindowPosChanged(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        Dim c As Control = Control.FromHandle(m.HWnd)
        If c IsNot Nothing Then
            c.Invalidate()
        End If
    End Sub

    Private Sub WmEraseBkgnd(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
    End Sub


    Private Sub WmSysCommand(ByRef m As System.Windows.Forms.Message)
        DefWndProc(m)
    End Sub

    ''' <summary>
    ''' Handles the WM_NCLBUTTONDOWN message.
    ''' </summary>
    ''' <param name="m">The Win32 Message object.</param>
    ''' <remarks>This event is the first to fire when user presses a mouse button on a 
    ''' a non-client area of a form.</remarks>
    Private Sub WmNCLButtonDown(ByRef m As System.Windows.Forms.Message)
        ' lParam carries screen coordinates packed with x in the low word and y in the high word,
        ' which the Point(Int32) constructor unpacks; for example, 0x00C80064 gives (100, 200)
        ' before conversion to window coordinates. wParam carries the hit-test code.
        Dim pt As Point = Me.ScreenToWindow(New Point(m.LParam.ToInt32()))
        Dim args As New NonClientMouseEventArgs(MouseButtons.Left, 1, pt.X, pt.Y, 0, m.WParam.ToInt32())

        OnNonClientMouseDown(args)

        ' A handler that sets Handled has done the whole job, so the default press handling is
        ' skipped. Either way, the message counts as processed.
        If args.Handled = False Then
            DefWndProc(m)
        End If

        m.Result = msg_success
    End Sub

    Private Sub WmNCMouseLeave(ByRef m As System.Windows.Forms.Message)
        ' OnNonClientMouseLeave uses no data from the arguments; it only resets the button images.
        OnNonClientMouseLeave(EventArgs.Empty)
    End Sub

    Private Sub WmSetText(ByRef m As System.Windows.Forms.Message)
        ' The default procedure stores the new text first, so the repaint that follows draws the
        ' new title. A region of 1 means the whole frame.
        DefWndProc(m)

        PaintNonClientArea(m.HWnd, New IntPtr(1))
    End Sub

    Private Sub WmNCActivate(ByRef m As System.Windows.Forms.Message)
        ' A minimized window gets the default activation handling. Otherwise the skin is repainted
        ' and the message is consumed, so the default procedure does not draw the system caption
        ' for the new active state.
        Dim frm As Form = CType(Control.FromHandle(m.HWnd), Form)
        If frm Is Nothing Then
            MyBase.WndProc(m)
            Return
        End If
        If frm.WindowState = FormWindowState.Minimized Then
            'form should paint the client area
            Me.DefWndProc(m)
        Else
            PaintNonClientArea(m.HWnd, New IntPtr(1))
            m.Result = msg_success
        End If
    End Sub

    Private Sub WmNCPaint(ByRef m As System.Windows.Forms.Message)
        ' wParam is the update region, or 1 for the whole frame, and is handed on to GetDCEx and
        ' to the clip region.
        PaintNonClientArea(m.HWnd, m.WParam)
        m.Result = msg_success
    End Sub

#End Region

#Region "窗体事件"

    Private Sub windowMessage(ByVal sysCommand As Integer)
        ' PostMessage only queues the command, so the click handler returns before the window
        ' closes or minimizes.
        PostMessage(Me._HwndParent, WM_SYSCOMMAND, sysCommand, IntPtr.Zero)
    End Sub

    ''' <param name="p">
    ''' Specifies mouse pointer position in the parent windows coordinates.
    ''' </param>
    Protected Overridable Function OnNonClientAreaHitTest(ByVal p As Point) As Integer
        ' The tests run in priority order: the three buttons, the icon (except on tool windows),
        ' the sizing edges of sizable styles, the 30-pixel caption band, the inner area, and
        ' finally HTBORDER.
        If recCls.Contains(p) Then
            Return HTCLOSE
        End If

        If recMax.Contains(p) Then
            Return HTMAXBUTTON
        End If

        If recMin.Contains(p) Then
            Return HTMINBUTTON
        End If

        Dim frm As Form = CType(Control.FromHandle(_HwndParent), Form)


        If frm.FormBorderStyle <> FormBorderStyle.FixedToolWindow AndAlso frm.FormBorderStyle <> FormBorderStyle.SizableToolWindow Then
            If recIcon.Contains(p) Then
                Return HTSYSMENU
            End If
        End If

        ' The window rectangle is moved to the origin, so client is the full window size at (0,
        ' 0), in the same coordinate system as p.
        Dim rcWnd As New RECT()

        GetWindowRect(_HwndParent, rcWnd)

        OffsetRect(rcWnd, -rcWnd.left, -rcWnd.top)

        Dim client As New Rectangle(0, 0, rcWnd.right - rcWnd.left, _
          rcWnd.bottom - rcWnd.top)

        If frm.FormBorderStyle = FormBorderStyle.SizableToolWindow OrElse frm.FormBorderStyle = FormBorderStyle.Sizable Then


            ' Each edge is one BorderSize wide. For an 800 x 600 window with a 1-pixel border, (0,
            ' 300) gives HTLEFT. (799, 599) gives HTBOTTOMRIGHT, because 799 >= 800 - 1 and 599 >=
            ' 600 - 1.
            If p.X <= SystemInformation.BorderSize.Width Then  '左边

                If p.Y <= SystemInformation.BorderSize.Height Then

                    Return HTTOPLEFT

                End If

                If p.Y >= (client.Height - SystemInformation.BorderSize.Height) Then

                    Return HTBOTTOMLEFT

                End If

                Return HTLEFT

            End If

            If p.X >= (client.Width - SystemInformation.BorderSize.Width) Then  '右边

                If p.Y <= SystemInformation.BorderSize.Height Then

                    Return HTTOPRIGHT

                End If

                If p.Y >= (client.Height - SystemInformation.BorderSize.Height) Then

                    Return HTBOTTOMRIGHT

                End If

                Return HTRIGHT

            End If

            If p.Y <= SystemInformation.BorderSize.Height Then  '上面

                If p.X <= SystemInformation.BorderSize.Width Then

                    Return HTTOPLEFT

                End If

                If p.X >= (client.Width - SystemInformation.BorderSize.Width) Then

                    Return HTTOPRIGHT

                End If

                Return HTTOP

            End If

            If p.Y >= (client.Height - SystemInformation.BorderSize.Height) Then ' 下面

                If p.X <= SystemInformation.BorderSize.Width Then

                    Return HTBOTTOMLEFT

                End If

                If p.X >= (client.Width - SystemInformation.BorderSize.Width) Then

                    Return HTBOTTOMRIGHT

                End If

                Return HTBOTTOM

            End If

        End If

        ' The caption band lies inside the border and ends at y = 30, the height
        ' OnNonClientAreaPaint gives the caption image. For the 800 x 600 example it is (1, 1,
        ' 798, 29), so (400, 10) gives HTCAPTION.
        Dim captionRect As New Rectangle(SystemInformation.BorderSize.Width, SystemInformation.BorderSize.Height, client.Width - 2 * SystemInformation.BorderSize.Width, 30 - SystemInformation.BorderSize.Height)

        If captionRect.Contains(p) Then
            Return HTCAPTION
        End If

        ' A point below the caption, inside the left and right borders and above the bottom
        ' border, counts as client.
        If p.X > SystemInformation.BorderSize.Width AndAlso p.X < (client.Right - SystemInformation.BorderSize.Width) AndAlso p.Y < (client.Bottom - SystemInformation.BorderSize.Height) Then
            Return HTCLIENT
        End If

        Return HTBORDER

    End Function

    ''' <summary>
    ''' Handles the WM_NCHITTEST message.
    ''' </summary>
    ''' <param name="m">The Win32 Message object.</param>
    Private Sub WmNCHitTest(ByRef m As System.Windows.Forms.Message)
        ' lParam is unpacked the same way as in WmNCLButtonDown, and the point is converted to
        ' window coordinates before the rectangle tests.
        Dim p As New Point(m.LParam.ToInt32())

        p = ScreenToWindow(p)

        m.Result = New IntPtr(OnNonClientAreaHitTest(p))

    End Sub


    ''' <summary>
    ''' Subtracts the window's top-left screen position: for a window at (100, 50), screen point
    ''' (130, 60) becomes (30, 10). The rec* rectangles and all hit tests use this system.
    ''' </summary>
    Private Function ScreenToWindow(ByVal screenPoint As Point) As Point

        Dim rc As New RECT()

        GetWindowRect(_HwndParent, rc)

        Return New Point(screenPoint.X - rc.left, screenPoint.Y - rc.top)

    End Function

    ''' <summary>
    ''' Translates window coordinates to screen coordinates.
    ''' </summary>
    ''' <param name="windowPoint">The window point.</param>
    Private Function WindowToScreen(ByVal windowPoint As Point) As Point
        ' The inverse of ScreenToWindow: window point (30, 10) of a window at (100, 50) becomes
        ' screen point (130, 60).
        Dim rc As New RECT()

        GetWindowRect(_HwndParent, rc)

        Return New Point(rc.left + windowPoint.X, rc.top + windowPoint.Y)

    End Function

#End Region


#Region "处理鼠标消息"
    ''' <param name="args">Arguments</param>
    ''' <remarks>Fires whenever a mouse button is pressed on a non-client area.</remarks>
    Protected Overridable Sub OnNonClientMouseDown(ByVal args As NonClientMouseEventArgs)
        ' Only left presses act. For each skinned button, DepressButton tracks the mouse until
        ' release, and the command is sent only if the release is over the same button. The event
        ' is marked Handled whether or not the command was sent.
        If args.Button <> MouseButtons.Left Then
            Return
        End If

        Select Case args.HitTest
            Case HTCLOSE
                If DepressButton(ThisCaptionButton.CloseButton) Then
                    SendMessage(Me.Handle, WM_SYSCOMMAND, SC_CLOSE, IntPtr.Zero)
                End If
                args.Handled = True
                Return
            Case HTMINBUTTON
                If DepressButton(ThisCaptionButton.MinButton) Then
                    SendMessage(Me.Handle, WM_SYSCOMMAND, SC_MINIMIZE, IntPtr.Zero)
                End If
                args.Handled = True
                Return
            Case HTMAXBUTTON
                If DepressButton(ThisCaptionButton.MaxButton) Then
                    ' The command depends on the current state: a maximized form is restored and
                    ' any other is maximized. SendMessage runs it before returning.
                    Dim frm As Form = CType(Control.FromHandle(Me.Handle), Form)
                    Dim cmd As Integer = CInt(IIf((frm.WindowState = FormWindowState.Maximized), SC_RESTORE, SC_MAXIMIZE))
                    SendMessage(Me.Handle, WM_SYSCOMMAND, cmd, IntPtr.Zero)
                End If
                args.Handled = True
                Return
        End Select
    End Sub

    Protected Overridable Sub OnNonClientMouseLeave(ByVal args As EventArgs)
        ' Without active tracking nothing is redrawn; otherwise all four button images are drawn
        ' in their normal state.
        If trakingMouse = False Then
            Return
        End If

        DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.normal)
        DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.normal)
        DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.normal)
        DrawButton(ThisCaptionButton.RestoreButton, CForm.ThisCaptionButtonState.normal)


    End Sub

    ''' <summary>
    ''' Returns true when the left mouse button is pressed. 
    ''' This function takes care of mouse buttons being switched.
    ''' </summary>
    Private Function leftKeyPressed() As Boolean
        ' GetKeyState sets the high bit, which makes the returned short negative, while the key is
        ' down. With swapped buttons, the physical left button reports as VK_RBUTTON.
        If mouseButtonsSwitched() Then

            Return (GetKeyState(VK_RBUTTON) < 0)
        Else

            Return (GetKeyState(VK_LBUTTON) < 0)
        End If
    End Function

    ''' <param name="args">Arguments</param>
    ''' <remarks>Fires whenever the mouse moves over a non-client area.</remarks>
    Protected Overridable Sub OnNonClientMouseMove(ByVal args As MouseEventArgs)
        ' Every move redraws all three buttons: hover for the one under the point and normal for
        ' the rest. IsZoomed picks the restore image for the max slot when the window is
        ' maximized.
        If recCls.Contains(args.X, args.Y) Then
            DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.over)
        Else
            DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.normal)
        End If

        If recMax.Contains(args.X, args.Y) Then
            If IsZoomed(_HwndParent) Then
                DrawButton(ThisCaptionButton.RestoreButton, CForm.ThisCaptionButtonState.over)
            Else
                DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.over)
            End If
        Else
            If IsZoomed(_HwndParent) Then
                DrawButton(ThisCaptionButton.RestoreButton, CForm.ThisCaptionButtonState.normal)
            Else
                DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.normal)
            End If

        End If
        If recMin.Contains(args.X, args.Y) Then
            DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.over)
        Else
            DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.normal)
        End If

    End Sub
    ''' <summary>
    ''' RestoreButton is drawn in recMax, the same slot as MaxButton.
    ''' </summary>
    Protected Enum ThisCaptionButton
        MinButton
        MaxButton
        CloseButton
        RestoreButton
    End Enum
    ''' <summary>
    ''' Each state selects the frame number that DrawButton passes: normal 1, over 2, preesed 4,
    ''' each capped at the button's Count.
    ''' </summary>
    Protected Enum ThisCaptionButtonState
        preesed
        normal
        over
    End Enum
    Protected Overridable Function DepressButton(ByVal btn As ThisCaptionButton) As Boolean
        ' Runs its own message loop until the left button is released, removing mouse messages for
        ' any window from the queue so no other handler sees them in the meantime. The button is
        ' drawn pressed while the cursor is over it and normal otherwise. The result says whether
        ' the release was inside the button.
        Dim inButton As Boolean = False
        Dim fMouseUp As Boolean

        fMouseUp = False
        While (fMouseUp = False)
            Dim msg As New Message()
            If PeekMessage(msg, IntPtr.Zero, WM_MOUSEFIRST, WM_MOUSELAST, PeekMessageRemove) Then
                Select Case msg.Msg

                    Case WM_LBUTTONUP

                        DrawButton(btn, CForm.ThisCaptionButtonState.normal)

                        ' The release point is in client coordinates of the window the
                        ' message went to, and is converted to window coordinates to match
                        ' the rec* rectangles.
                        Dim pt As Point = New Point(msg.LParam.ToInt32())
                        ClientToScreen(msg.HWnd, pt)
                        pt = ScreenToWindow(pt)

                        Select Case btn
                            Case ThisCaptionButton.CloseButton
                                inButton = recCls.Contains(pt)
                            Case ThisCaptionButton.MaxButton
                                inButton = recMax.Contains(pt)
                            Case ThisCaptionButton.MinButton
                                inButton = recMin.Contains(pt)
                            ' No rectangle is tested for RestoreButton, so inButton stays False
                            ' and the function returns False for it.
                            Case ThisCaptionButton.RestoreButton

                        End Select

                        fMouseUp = True

                    Case WM_MOUSEMOVE

                        ' Move points get the same conversion as the release point, so they are
                        ' compared with the same window-coordinate rectangles.
                        Dim pt As Point = New Point(msg.LParam.ToInt32())
                        ClientToScreen(msg.HWnd, pt)
                        pt = ScreenToWindow(pt)

                        Select Case btn
                            Case ThisCaptionButton.CloseButton
                                If recCls.Contains(pt) Then
                                    DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.preesed)
                                Else
                                    DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.normal)
                                End If
                            Case ThisCaptionButton.MaxButton
                                If (recMax.Contains(pt)) Then
                                    DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.preesed)
                                Else
                                    DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.normal)
                                End If
                            Case ThisCaptionButton.MinButton
                                If (recMin.Contains(pt)) Then
                                    DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.preesed)
                                Else
                                    DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.normal)
                                End If
                            Case ThisCaptionButton.RestoreButton

                        End Select

                End Select
            End If
        End While

        Return inButton
    End Function
    Protected Sub DrawButton(ByVal btn As ThisCaptionButton, ByVal tcbs As ThisCaptionButtonState)
        ' Passing 1 as the region with DCX_WINDOW gives a DC for the whole window frame. The
        ' button is drawn straight to the screen, not through the memory bitmap of
        ' PaintNonClientArea, so it can change between full frame paints. If no DC is obtained,
        ' nothing is drawn.
        Dim hdcParent As IntPtr = GetDCEx(Me._HwndParent, New IntPtr(1), _
        DCX_WINDOW Or DCX_CACHE Or DCX_CLIPSIBLINGS Or DCX_INTERSECTRGN)

        If hdcParent.Equals(IntPtr.Zero) Then
            Return
        End If

        Dim g As Graphics = Graphics.FromHdc(hdcParent)

        ' Close, max and min are drawn into their own rectangles; restore shares recMax with max.
        Select Case btn
            Case ThisCaptionButton.CloseButton

                Select Case tcbs
                    Case CForm.ThisCaptionButtonState.normal
                        DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 1), Me.CloseButton.stretchMargins, recCls)
                    Case CForm.ThisCaptionButtonState.over
                        DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 2), Me.CloseButton.stretchMargins, recCls)
                    Case CForm.ThisCaptionButtonState.preesed
                        DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 4), Me.CloseButton.stretchMargins, recCls)
                End Select
            Case ThisCaptionButton.MaxButton
                Select Case tcbs
                    Case CForm.ThisCaptionButtonState.normal
                        DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 1), Me.MaxButton.stretchMargins, recMax)
                    Case CForm.ThisCaptionButtonState.over
                        DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 2), Me.MaxButton.stretchMargins, recMax)
                    Case CForm.ThisCaptionButtonState.preesed
                        DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 4), Me.MaxButton.stretchMargins, recMax)
                End Select
            Case ThisCaptionButton.MinButton
                Select Case tcbs
                    Case CForm.ThisCaptionButtonState.normal
                        DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 1), Me.MinButton.stretchMargins, recMin)
                    Case CForm.ThisCaptionButtonState.over
                        DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 2), Me.MinButton.stretchMargins, recMin)
                    Case CForm.ThisCaptionButtonState.preesed
                        DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 4), Me.MinButton.stretchMargins, recMin)
                End Select
            Case ThisCaptionButton.RestoreButton
                Select Case tcbs
                    Case CForm.ThisCaptionButtonState.normal
                        DrawImage(g, Me.RestoreButton.Image, Me.RestoreButton.Count, Math.Min(Me.RestoreButton.Count, 1), Me.RestoreButton.stretchMargins, recMax)
                    Case CForm.ThisCaptionButtonState.over
                        DrawImage(g, Me.RestoreButton.Image, Me.RestoreButton.Count, Math.Min(Me.RestoreButton.Count, 2), Me.RestoreButton.stretchMargins, recMax)
                    Case CForm.ThisCaptionButtonState.preesed
                        DrawImage(g, Me.RestoreButton.Image, Me.RestoreButton.Count, Math.Min(Me.RestoreButton.Count, 4), Me.RestoreButton.stretchMargins, recMax)
                End Select
        End Select
        ' The Graphics is disposed before the DC it wraps is released.
        g.Dispose()
        ReleaseDC(Me._HwndParent, hdcParent)

    End Sub

    ''' <summary>
    ''' Paints the nonclient area of the control if it is a top level parent window.
    ''' </summary>
    ''' <param name="hWnd">Parent windows handle</param>
    ''' <param name="hRgn">
    ''' The update region of the window or, if wParam is set to 1, the entire non client\client area.
    ''' </param>
    ''' <remarks>
    ''' When dealing with non client area, keep in mind that, by definition,
    ''' it is always relative to the parent window. Even though you may hook
    ''' messages and raise events for child windows. 
    ''' </remarks>
    Private Sub PaintNonClientArea(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr)
        Dim rcWnd As New RECT()

        '****非客户区矩形区域****
        If GetWindowRect(hWnd, rcWnd) = 0 Then
            Return
        End If

        '******非客户区大小******
        Dim _bounds As New Rectangle(0, 0, rcWnd.right - rcWnd.left, _
          rcWnd.bottom - rcWnd.top)


        ' A zero width or height leaves nothing to paint, so no DC or bitmap is requested.
        If _bounds.Width = 0 OrElse _bounds.Height = 0 Then

            Return

        End If


        Dim clipRegion As Region = Nothing

        ' A value of 1 means the whole window, with no clip region. Any other value is an update
        ' region, wrapped as a Region and disposed in the outer Finally.
        If hRgn.Equals(New IntPtr(1)) = False Then

            clipRegion = Region.FromHrgn(hRgn)

        End If

        Dim hDCwindow As IntPtr = GetDCEx(hWnd, hRgn, DCX_WINDOW Or DCX_CACHE Or DCX_CLIPSIBLINGS Or DCX_INTERSECTRGN)

        If hDCwindow.Equals(IntPtr.Zero) Then

            Return

        End If

        Try
            ' The client area is filled with the form's BackColor through the form's own Graphics,
            ' directly on screen, before the frame is composed.
            Dim c As Form = CType(Control.FromHandle(hWnd), Form)
            If c IsNot Nothing Then
                Dim g1 As Graphics = c.CreateGraphics()
                Using brush As New SolidBrush(c.BackColor)
                    g1.FillRectangle(brush, c.ClientRectangle)
                End Using
                g1.Dispose()
            End If

            ' Double buffering: the current window image is copied into a memory bitmap of the
            ' same size, the skin is painted over it there, and the result is copied back in one
            ' BitBlt, so the frame is never shown half drawn.
            Dim hDCMem As IntPtr = CreateCompatibleDC(hDCwindow)
            Dim hBmp As IntPtr = CreateCompatibleBitmap(hDCwindow, _
              _bounds.Width, _bounds.Height)

            Try
                SelectObject(hDCMem, hBmp)

                '****暂时保存窗体****
                BitBlt(hDCMem, 0, 0, _bounds.Width, _bounds.Height, _
                  hDCwindow, 0, 0, TernaryRasterOperations.SRCCOPY)


                Dim g As Graphics = Graphics.FromHdc(hDCMem)

                '****重绘窗体****
                OnNonClientAreaPaint(New NonClientPaintEventArgs(g, _
                  _bounds, clipRegion))

                g.Dispose()

                '*****写回获取的窗体****
                BitBlt(hDCwindow, 0, 0, _bounds.Width, _bounds.Height, _
                  hDCMem, 0, 0, TernaryRasterOperations.SRCCOPY)

            Finally
                ' The bitmap and the memory DC are freed even when painting throws.
                ' The DC goes first, so the bitmap is no longer selected into it when it is deleted.
                DeleteDC(hDCMem)
                DeleteObject(hBmp)
            End Try
        Finally
            ' Handle is the subclassed window, which is the same window as hWnd for every call
            ' made from this window's messages.
            ReleaseDC(Handle, hDCwindow)
            If clipRegion IsNot Nothing Then clipRegion.Dispose()

        End Try

    End Sub

    Private Sub WmNCCalcSize(ByRef m As System.Windows.Forms.Message)

        Dim rc As RECT

        ' With a nonzero wParam, lParam points to NCCALCSIZE_PARAMS, whose first rectangle comes
        ' in as the proposed window rectangle and goes out as the client rectangle. With zero,
        ' lParam points to a single RECT that is treated the same way.
        If m.WParam <> IntPtr.Zero Then

            Dim cs As NCCALCSIZE_PARAMS = DirectCast(Marshal.PtrToStructure(m.LParam, GetType(NCCALCSIZE_PARAMS)), NCCALCSIZE_PARAMS)

            ' Making the proposed client rectangle equal to the whole window rectangle leaves no
            ' system frame, and PaintNonClientArea paints the skinned caption and borders instead.
            ' For example, a window at (100, 50) sized 800 x 600 gets rect0 = (100, 50, 900, 650).
            ' Mono passes no WINDOWPOS; rect0 then already holds the proposed window rectangle.
            If cs.lppos <> IntPtr.Zero Then
                Dim p As WINDOWPOS = DirectCast(Marshal.PtrToStructure(cs.lppos, GetType(WINDOWPOS)), WINDOWPOS)
                cs.rect0 = Me.calculateframesize(p.x, p.y, p.cx, p.cy)
            End If
            cs.rect1 = cs.rect0

            Marshal.StructureToPtr(cs, m.LParam, False)

            ' 1024 is WVR_VALIDRECTS, which says rect1 and rect2 hold the valid destination and
            ' source rectangles.
            m.Result = CType(1024, IntPtr)
        Else

            rc = DirectCast(m.GetLParam(GetType(RECT)), RECT)

            ' calculateframesize turns (left, top, width, height) back into a RECT, so the
            ' rectangle is written back unchanged: (100, 50, 900, 650) gives width 800 and height
            ' 600, and returns (100, 50, 900, 650).
            rc = Me.calculateframesize(rc.left, rc.top, rc.right - rc.left, rc.bottom - rc.top)

            Marshal.StructureToPtr(rc, m.LParam, True)

            m.Result = New IntPtr(0)
        End If

        ' The frame is invalidated, and the base procedure then runs with the updated structure.
        InvalidWindow(_HwndParent)

        MyBase.WndProc(m)
    End Sub

    Private Sub WmNcMouseMove(ByRef m As System.Windows.Forms.Message)
        ' Converts the screen point and reports a move with no button, which redraws each button's
        ' hover state.
        Dim windowPoint As Point = Me.ScreenToWindow(New Point(m.LParam.ToInt32()))

        Me.OnNonClientMouseMove(New MouseEventArgs(MouseButtons.None, 0, windowPoint.X, windowPoint.Y, 0))
    End Sub
    Private Function hitTest() As HIT_CONSTANTS
        ' Uses the live cursor position instead of message coordinates, so it can be called from
        ' any message, including WM_TIMER. It returns HTCLIENT, not the system code, when no
        ' skinned button is under the cursor.
        Dim hitPoint As Point = Me.ScreenToWindow(Cursor.Position)

        If recCls.Contains(hitPoint) Then
            Return HIT_CONSTANTS.HTCLOSE
        End If

        If recMax.Contains(hitPoint) Then
            Return HIT_CONSTANTS.HTMAXBUTTON
        End If

        If recMin.Contains(hitPoint) Then
            Return HIT_CONSTANTS.HTMINBUTTON
        End If

        Return HIT_CONSTANTS.HTCLIENT
    End Function

#Region "绘制窗口"
    ''' <remarks>The non client area is always relative to the 
    ''' the top level parent window boundaries.</remarks>
    Public Class NonClientPaintEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Graphics is on the memory DC, and Bounds starts at (0, 0) with the window's size.
        ''' ClipRegion is Nothing when the whole window is painted. PaintNonClientArea disposes the
        ''' Graphics and the region right after the handler returns, so a handler must not keep
        ''' them.
        ''' </summary>
        Private _bounds As Rectangle
        Private _clipRegion As Region
        Private _graphics As Graphics

        Public Sub New(ByVal g As Graphics, ByVal paintBounds As Rectangle, ByVal clip As Region)


            _graphics = g

            _bounds = paintBounds

            _clipRegion = clip

        End Sub

        Public ReadOnly Property Bounds() As Rectangle
            Get
                Return _bounds
            End Get

        End Property

        Public ReadOnly Property ClipRegion() As Region
            Get
                Return _clipRegion
            End Get

        End Property

        Public ReadOnly Property Graphics() As Graphics
            Get
                Return _graphics
            End Get

        End Property


    End Class

    Public Class NonClientMouseEventArgs
        Inherits MouseEventArgs

        ''' <summary>
        ''' Adds the raw hit-test code and a Handled flag; a handler that sets Handled tells
        ''' WmNCLButtonDown to skip the default processing.
        ''' </summary>
        Private _hitTest As Integer
        Private _handled As Boolean

        Public Sub New(ByVal mouseButton As MouseButtons, ByVal clickCount As Integer, ByVal xPos As Integer, ByVal yPos As Integer, ByVal wheelDelta As Integer, ByVal hitTestValue As Integer)
            MyBase.New(mouseButton, clickCount, xPos, yPos, wheelDelta)
            _hitTest = hitTestValue
        End Sub

        Public Property HitTest() As Integer
            Get
                Return _hitTest
            End Get
            Set(value As Integer)
                _hitTest = value
            End Set
        End Property

        Public Property Handled() As Boolean
            Get
                Return _handled
            End Get
            Set(value As Boolean)
                _handled = value
            End Set
        End Property

    End Class


    Protected Overridable Sub OnNonClientAreaPaint(ByVal e As NonClientPaintEventArgs)

        ' The layout is a caption 30 pixels high across the top, 3-pixel left and right borders
        ' below it, and a 3-pixel bottom strip. A borderless form is not painted at all. The frame
        ' images are drawn first, then the buttons, then the icon and title on top.
        Dim frm As Form = CType(Control.FromHandle(_HwndParent), Form)

        If frm IsNot Nothing AndAlso frm.FormBorderStyle = FormBorderStyle.None Then
            Return
        End If

        Dim rc As Rectangle = e.Bounds

        DrawUtil.DrawImage(e.Graphics, Me.FrameCaption.Image, Me.FrameCaption.Count, Math.Min(Me.FrameCaption.Count, 1), Me.FrameCaption.stretchMargins, _
                        New Rectangle(rc.Left, rc.Top, rc.Width, 30))
        DrawUtil.DrawImage(e.Graphics, Me.FrameLeft.Image, Me.FrameLeft.Count, Math.Min(Me.FrameLeft.Count, 1), Me.FrameLeft.stretchMargins, _
                        New Rectangle(rc.Left, rc.Top + 30, 3, rc.Height - 30))
        DrawUtil.DrawImage(e.Graphics, Me.FrameBottom.Image, Me.FrameBottom.Count, Math.Min(Me.FrameBottom.Count, 1), Me.FrameBottom.stretchMargins, _
                        New Rectangle(rc.Left + 3, rc.Bottom - 3, rc.Width, 3))
        DrawUtil.DrawImage(e.Graphics, Me.FrameRight.Image, Me.FrameRight.Count, Math.Min(Me.FrameRight.Count, 1), Me.FrameRight.stretchMargins, _
                        New Rectangle(rc.Right - 3, rc.Top + 30, 3, rc.Height - 30))

        ' The slot width is MinButton's image width divided by its Count, and it is used for all
        ' three buttons. With a 120-pixel image, Count 4 and an 800-pixel window, the slots are 30
        ' wide at x = 701 (min), 733 (max) and 765 (close), all at y = 5. A hidden button keeps
        ' its position but has zero size, so hit tests never find it.
        If (frm IsNot Nothing) Then
            If (Not frm.ControlBox) Then
                Me.recMin = New Rectangle(rc.Right - 9 - 3 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Me.recMax = New Rectangle(rc.Right - 7 - 2 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Me.recCls = New Rectangle(rc.Right - 5 - Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
            Else
                ' Tool windows, and forms with MinimizeBox or MaximizeBox off, get a zero-sized
                ' slot for that button. Close always gets its full size while the control box is
                ' shown.
                If Not frm.MinimizeBox OrElse frm.FormBorderStyle = FormBorderStyle.FixedToolWindow OrElse frm.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
                    Me.recMin = New Rectangle(rc.Right - 9 - 3 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Else
                    Me.recMin = New Rectangle(rc.Right - 9 - 3 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
                End If
                If Not frm.MaximizeBox OrElse frm.FormBorderStyle = FormBorderStyle.FixedToolWindow OrElse frm.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
                    Me.recMax = New Rectangle(rc.Right - 7 - 2 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Else
                    Me.recMax = New Rectangle(rc.Right - 7 - 2 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
                End If
                Me.recCls = New Rectangle(rc.Right - 5 - Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
            End If
        Else
            ' With no Form behind the handle, a dialog shows only the close button and anything
            ' else shows all three.
            If (Not _IsDialog) Then
                Me.recMin = New Rectangle(rc.Right - 9 - 3 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
                Me.recMax = New Rectangle(rc.Right - 7 - 2 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
                Me.recCls = New Rectangle(rc.Right - 5 - Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)

            Else
                Me.recMin = New Rectangle(rc.Right - 9 - 3 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Me.recMax = New Rectangle(rc.Right - 7 - 2 * Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, 0, 0)
                Me.recCls = New Rectangle(rc.Right - 5 - Me.MinButton.Image.Width / Me.MinButton.Count, rc.Top + 5, (Me.MinButton.Image.Width / Me.MinButton.Count), Me.MinButton.Image.Height)
            End If
        End If

        DrawUtil.DrawImage(e.Graphics, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 1), Me.MinButton.stretchMargins, recMin)

        ' The restore image replaces the max image when the form is maximized; a minimized form
        ' gets no image in that slot here.
        If (frm IsNot Nothing) Then
            If (frm.WindowState = FormWindowState.Maximized) Then
                DrawUtil.DrawImage(e.Graphics, Me.RestoreButton.Image, Me.RestoreButton.Count, Math.Min(Me.RestoreButton.Count, 1), Me.RestoreButton.stretchMargins, recMax)
            ElseIf (frm.WindowState = FormWindowState.Normal) Then
                DrawUtil.DrawImage(e.Graphics, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 1), Me.MaxButton.stretchMargins, recMax)
            End If
        End If

        DrawUtil.DrawImage(e.Graphics, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 1), Me.CloseButton.stretchMargins, recCls)

        ' After the full repaint, each button is redrawn directly on the window in the state that
        ' matches the current cursor position and left-button state, so a repaint during hover or
        ' press keeps the highlight.
        Dim pt As Point = Me.ScreenToWindow(Cursor.Position)

        If recCls.Contains(pt.X, pt.Y) Then
            If leftKeyPressed() Then
                Me.DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.preesed)
            Else
                Me.DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.over)
            End If
        Else

            Me.DrawButton(ThisCaptionButton.CloseButton, CForm.ThisCaptionButtonState.normal)

        End If

        If recMax.Contains(pt.X, pt.Y) Then
            If (frm IsNot Nothing) Then
                If (frm.WindowState = FormWindowState.Maximized) Then
                    If leftKeyPressed() Then
                        Me.DrawButton(ThisCaptionButton.RestoreButton, CForm.ThisCaptionButtonState.preesed)
                    Else
                        Me.DrawButton(ThisCaptionButton.RestoreButton, CForm.ThisCaptionButtonState.over)
                    End If
                Else
                    If leftKeyPressed() Then
                        Me.DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.preesed)
                    Else
                        Me.DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.over)
                    End If
                End If
            End If
        Else
            Me.DrawButton(ThisCaptionButton.MaxButton, CForm.ThisCaptionButtonState.normal)
        End If

        If recMin.Contains(pt.X, pt.Y) Then
            If leftKeyPressed() Then
                Me.DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.preesed)
            Else
                Me.DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.over)
            End If
        Else
            Me.DrawButton(ThisCaptionButton.MinButton, CForm.ThisCaptionButtonState.normal)
        End If

        ' DrawIcon also refreshes recIcon, which OnNonClientAreaHitTest uses for HTSYSMENU.
        Me.DrawIcon(e.Graphics, _HwndParent, rc)
        Me.DrawTitle(e.Graphics, rc)


    End Sub
#End Region
    ''' <summary>
    ''' Public, so other code can force a synchronous repaint of the skinned frame together with an
    ''' invalidation of the whole window; most state changes here end with this call.
    ''' </summary>
    Public Sub InvalidWindow(ByVal hWndTarget As IntPtr)
        'notify windows that the frame has changed.
        DrawUtil.RedrawWindow(hWndTarget, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE Or _
            RDW_INTERNALPAINT Or RDW_UPDATENOW Or RDW_FRAME)
    End Sub

    ''' <summary>
    ''' Draws the window icon in the form's caption.
    ''' </summary>
    ''' <param name="g">Graphics instance.</param>
    ''' <param name="hWnd">Parent windows handle</param>
    ''' <param name="bounds">
    ''' Non-client are of the parent window.
    ''' </param>
    Protected Sub DrawIcon(ByVal g As Graphics, ByVal hWnd As IntPtr, ByVal bounds As Rectangle)
        ' The icon sits 6 pixels right of and 8 pixels below the window corner, at small-icon
        ' size. Hit testing treats that same rectangle as the system menu.
        Dim iconBounds As New Rectangle(bounds.Left + 6, bounds.Top + 8, _
          SystemInformation.SmallIconSize.Width, SystemInformation.SmallIconSize.Height)

        If Me.recIcon <> iconBounds Then

            Me.recIcon = iconBounds

        End If

        Dim hIcon As IntPtr = IntPtr.Zero

        ' A wParam of 0 asks for the small icon (ICON_SMALL). With no icon, or one that reports
        ' zero size, nothing is drawn, but recIcon has already been updated.
        hIcon = SendMessage(hWnd, WM_GETICON, IntPtr.Zero, IntPtr.Zero)

        If hIcon.Equals(IntPtr.Zero) Then

            Return

        End If

        Dim ico As Icon = Icon.FromHandle(hIcon)

        If ico.Width = 0 Or ico.Height = 0 Then

            Return

        End If

        If ico IsNot Nothing Then

            g.DrawIcon(ico, iconBounds)

        End If

    End Sub
    Protected Sub DrawTitle(ByVal g As Graphics, ByVal bounds As Rectangle)
        Dim iconBounds As New Rectangle(bounds.Left + 6, bounds.Top + 8, SystemInformation.SmallIconSize.Width, SystemInformation.SmallIconSize.Height)


        If Me.recIcon <> iconBounds Then
            Me.recIcon = iconBounds
        End If

        Dim hIcon As IntPtr = IntPtr.Zero

        ' Same small-icon query as DrawIcon. Without an icon, a non-dialog window gets no title; a
        ' dialog draws its title left-aligned, from the border to the close button, at caption
        ' height.
        hIcon = SendMessage(Me._HwndParent, WM_GETICON, IntPtr.Zero, IntPtr.Zero)

        Dim titleFormat As StringFormat

        If (hIcon.Equals(IntPtr.Zero)) Then

            If Not Me._IsDialog Then
                Return
            End If
            titleFormat = New StringFormat()
            With titleFormat
                .HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
                .FormatFlags = StringFormatFlags.NoWrap
                .Alignment = StringAlignment.Near
                .LineAlignment = StringAlignment.Center
            End With
            Dim textBrush As SolidBrush = New SolidBrush(SystemColors.ActiveCaptionText)
            Dim titleRect As Rectangle = New Rectangle(SystemInformation.BorderSize.Width, SystemInformation.BorderSize.Height, Me.recCls.Left - SystemInformation.BorderSize.Width, SystemInformation.CaptionHeight)
            Dim sb As StringBuilder = New StringBuilder(65535)
            GetWindowText(Me.Handle, sb, 65535)
            g.DrawString(sb.ToString(), SystemFonts.CaptionFont, textBrush, titleRect, titleFormat)
            textBrush.Dispose()
            titleFormat.Dispose()
            Return
        End If

        Dim ico As Icon = Icon.FromHandle(hIcon)

        Dim textrect As New Rectangle()

        Dim textOffsetY As Integer

        ' With an icon, the text starts to the right of it. For CaptionHeight 23, a 1-pixel border
        ' and a 16-pixel icon at top 8: titleRect1.Bottom = 24 and textOffsetY = (24 - 16) / 2 =
        ' 4, so X = 4 + 16 + 4 = 24, Y = 8 + 0 and the height is 16. The width reaches to 4 pixels
        ' left of recMin.
        Dim titleRect1 As New Rectangle(SystemInformation.BorderSize.Width, _
          SystemInformation.BorderSize.Height, Me.recMin.Left - SystemInformation.BorderSize.Width, _
          SystemInformation.CaptionHeight)

        textOffsetY = CInt((titleRect1.Bottom - ico.Height) / 2)
        textrect.X = textOffsetY + IIf((ico.Height > 0), ico.Height + 4, 0)
        textrect.Width = (Me.recMin.Left - 4) - textrect.X
        textrect.Y = Me.recIcon.Top + IIf((Me.recIcon.Height - ico.Height) / 2 > 0, (Me.recIcon.Height - ico.Height) / 2, 0)
        textrect.Height = SystemInformation.SmallIconSize.Height
        Dim format1 As StringFormat = New StringFormat()


        With format1

            .HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
            .FormatFlags = StringFormatFlags.NoWrap
            .Alignment = StringAlignment.Near
            .LineAlignment = StringAlignment.Center

        End With

        Dim textBrush1 As New SolidBrush(SystemColors.ActiveCaptionText)

        ' The title is read from the window, which also serves a dialog that no Form stands
        ' behind.
        Dim title As New StringBuilder(65535)
        GetWindowText(Me.Handle, title, 65535)
        g.DrawString(title.ToString(), SystemFonts.CaptionFont, _
          textBrush1, textrect, format1)

        textBrush1.Dispose()
        format1.Dispose()

    End Sub
    ''' <summary>
    ''' Converts a position and size into left, top, right and bottom: (100, 50, 800, 600) gives
    ''' (100, 50, 900, 650).
    ''' </summary>
    Private Function calculateframesize(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As RECT
        Return New RECT(x, y, x + x2, y + y2)
    End Function
#End Region

#Region "鼠标事件"
    ''' <summary>
    ''' trackMouseEventInfo is built once and reused. trakingMouse records that tracking is active
    ''' and gates OnNonClientMouseLeave.
    ''' </summary>
    Private trackMouseEventInfo As TRACKMOUSEEVENT
    Private trakingMouse As Boolean

    ''' <summary>
    ''' Hooks mouse tracking events for WM_NCMOUSEMOVE
    ''' and WM_NCMOUSELEAVE so that OnNonClientMouseMove and
    ''' OnNonClientMouseLeave are fired appropriately.
    ''' </summary>
    Private Sub HookMouseEvent()
        ' Registers only once until UnhookMouseEvent clears the flag. The leave and non-client
        ' flags ask for WM_NCMOUSELEAVE when the cursor leaves the frame.
        If trakingMouse = False Then
            trakingMouse = True
            If (trackMouseEventInfo Is Nothing) Then
                trackMouseEventInfo = New TRACKMOUSEEVENT()
                trackMouseEventInfo.dwFlags = TME_HOVER Or TME_LEAVE Or TME_NONCLIENT
                trackMouseEventInfo.hwndTrack = Me.Handle
            End If
            TrackMouseEvent2(trackMouseEventInfo)
        End If
    End Sub
    Private Sub UnhookMouseEvent()
        ' Clears only the flag, so OnNonClientMouseLeave stops redrawing and the next
        ' HookMouseEvent registers tracking again.
        trakingMouse = False
    End Sub
#End Region

End Class
