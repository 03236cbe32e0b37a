' Skins the button strip of an up-down window. It subclasses the window's handle and hooks the
' paint and mouse events of each child control whose type name matches UpDownButtons. The mouse
' handlers move one shared state field between normal, hover and pressed and then invalidate the
' strip. The paint handler chooses an image index for each half from that state and from where the
' cursor is. One constructor takes ready-made spin images; the other builds them from a combo box
' arrow image and owns the bitmaps it makes. Dispose releases the handle, unhooks the events and
' frees any bitmaps it owns.
Imports System.Xml.Serialization

Public Class CNumericUpDown
    Inherits NativeWindow
    Implements IDisposable

    Private _HwndMy As IntPtr = IntPtr.Zero '控件的Hwnd

    Private _NumericSpinDownImage As CNumericSpinDownImage
    Private _NumericSpinUpImage As CNumericSpinUpImage
    Private _ComboBoxImage As CComboBoxImage
    Private _ComboBoxArrowImage As CComboBoxArrowImage

    ''' <summary>
    ''' One state value is shared by every hooked child. For the half under the cursor, the paint
    ''' handler turns normal into index 4, hover into 3 and pressed into 2, and a disabled strip
    ''' always uses 1.
    ''' </summary>
    Private Enum State
        preesed '鼠标按下
        hover '鼠标在控件上悬停
        normal '正常
    End Enum
    ''' <summary>
    ''' Only the second constructor creates these arrow bitmaps; this instance owns and disposes
    ''' them, and with the first constructor they stay Nothing.
    ''' </summary>
    Dim imgDown, imgUp As Bitmap
    Private m_state As State = State.normal

    ''' <summary>
    ''' 构造函数中实例化重绘窗体的NumericUpDown
    ''' </summary>
    ''' <param name="HwndMy">用于重绘的控件Hwnd</param>
    Public Sub New(ByVal HwndMy As IntPtr, ByVal NSDImage As CNumericSpinDownImage, ByVal NSUImage As CNumericSpinUpImage, ByVal ComboBoxImage As CComboBoxImage)
        _HwndMy = HwndMy
        _NumericSpinDownImage = NSDImage
        _NumericSpinUpImage = NSUImage
        _ComboBoxImage = ComboBoxImage

        ' Child windows are chosen by their WinForms control type name, compared without regard to
        ' case, so only the button strip receives the paint and mouse handlers.
        Dim iChildHwnds As List(Of IntPtr) = DrawUtil.GetChildWindows(_HwndMy)
        If Not iChildHwnds Is Nothing Then
            Dim ctl As Control
            For i As Integer = 0 To iChildHwnds.Count - 1
                ctl = Control.FromHandle(iChildHwnds(i))
                If ctl.GetType.Name.ToLower() = "updownbuttons".ToLower() Then
                    AddHandler ctl.Paint, AddressOf Btn_Paint
                    AddHandler ctl.MouseEnter, AddressOf Btn_OnMouseEnter
                    AddHandler ctl.MouseDown, AddressOf Btn_OnMouseDown
                    AddHandler ctl.MouseUp, AddressOf Btn_OnMouseUp
                    AddHandler ctl.MouseLeave, AddressOf Btn_OnMouseLeave
                End If
            Next
        End If
        ' This subclasses the up-down window itself, but WndProc only forwards messages, so all
        ' custom drawing happens in the children's Paint handler.
        Me.AssignHandle(_HwndMy)
    End Sub


    ''' <summary>
    ''' 构造函数中实例化重绘窗体的NumericUpDown
    ''' </summary>
    ''' <param name="HwndMy">用于重绘的控件Hwnd</param>
    Public Sub New(ByVal HwndMy As IntPtr, ByVal ComboBoxArrowImage As CComboBoxArrowImage, ByVal ComboBoxImage As CComboBoxImage)
        _HwndMy = HwndMy

        ' The arrow is copied at its own size into a new bitmap that this instance owns, so the
        ' flip below never changes the caller's image.
        imgDown = New Bitmap(ComboBoxArrowImage.Image.Width, ComboBoxArrowImage.Image.Height)

        Dim gD As Graphics = Graphics.FromImage(imgDown)
        gD.DrawImage(ComboBoxArrowImage.Image, New Rectangle(0, 0, imgDown.Width, imgDown.Height), New Rectangle(0, 0, imgDown.Width, imgDown.Height), GraphicsUnit.Pixel)
        gD.Dispose()
        ' The up image is the down image mirrored top to bottom: a clone flipped on the Y axis, so
        ' row 0 of imgDown becomes the last row of imgUp.
        imgUp = imgDown.Clone
        imgUp.RotateFlip(RotateFlipType.RotateNoneFlipY) '上下 翻转

        ' This keeps a private copy of the arrow settings; its margins and Count are given to both
        ' spin images so they stretch and index exactly like the source arrow.
        _ComboBoxArrowImage = New CComboBoxArrowImage(ComboBoxArrowImage.Image, ComboBoxArrowImage.stretchMargins)
        _ComboBoxArrowImage.Count = ComboBoxArrowImage.Count
        _ComboBoxImage = ComboBoxImage

        _NumericSpinDownImage = New CNumericSpinDownImage(imgDown, _ComboBoxArrowImage.stretchMargins)
        _NumericSpinDownImage.Count = _ComboBoxArrowImage.Count

        _NumericSpinUpImage = New CNumericSpinUpImage(imgUp, _ComboBoxArrowImage.stretchMargins)
        _NumericSpinUpImage.Count = _ComboBoxArrowImage.Count

        ' Children are hooked the same way as in the first constructor, with the same
        ' case-insensitive type-name match.
        Dim iChildHwnds As List(Of IntPtr) = DrawUtil.GetChildWindows(_HwndMy)
        If Not iChildHwnds Is Nothing Then
            Dim ctl As Control
            For i As Integer = 0 To iChildHwnds.Count - 1
                ctl = Control.FromHandle(iChildHwnds(i))
                If ctl.GetType.Name.ToLower() = "updownbuttons".ToLower() Then
                    AddHandler ctl.Paint, AddressOf Btn_Paint
                    AddHandler ctl.MouseEnter, AddressOf Btn_OnMouseEnter
                    AddHandler ctl.MouseDown, AddressOf Btn_OnMouseDown
                    AddHandler ctl.MouseUp, AddressOf Btn_OnMouseUp
                    AddHandler ctl.MouseLeave, AddressOf Btn_OnMouseLeave
                End If
            Next
        End If
        Me.AssignHandle(_HwndMy)
    End Sub
    ''' <summary>
    ''' Every message goes straight to the default handling; the skin is drawn by the hooked Paint
    ''' handlers instead.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Every hooked child shares m_state, so entering any of them sets hover for the next paint.
    ''' </summary>
    Private Sub Btn_OnMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        m_state = State.hover
        Dim ctl As Control = CType(sender, Control)
        ctl.Invalidate()
    End Sub
    ''' <summary>
    ''' Only the left button changes the state; other buttons leave the current look alone.
    ''' </summary>
    Private Sub Btn_OnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            m_state = State.preesed
            Dim ctl As Control = CType(sender, Control)
            ctl.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Releasing the left button goes back to hover rather than normal, and only MouseLeave resets
    ''' the state to normal.
    ''' </summary>
    Private Sub Btn_OnMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            m_state = State.hover
            Dim ctl As Control = CType(sender, Control)
            ctl.Invalidate()
        End If
    End Sub
    Private Sub Btn_OnMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        m_state = State.normal
        Dim ctl As Control = CType(sender, Control)
        ctl.Invalidate()
    End Sub
    ''' <summary>
    ''' The client area is split into a top half R1 for up and a bottom half R2 for down. Height 20
    ''' gives R1 at Y 0 and R2 at Y 10, each 10 high. With Height 21, R2 takes the odd row.
    ''' </summary>
    Private Sub Btn_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim ctl As Control = CType(sender, Control)
        Dim _MousePoint As Point
        Dim rect As DrawUtil.RECT
        Dim _Rec = ctl.ClientRectangle
        Dim R1 As New Rectangle(_Rec.X, _Rec.Y, _Rec.Width, _Rec.Height \ 2)
        Dim R2 As New Rectangle(_Rec.X, _Rec.Y + (_Rec.Height \ 2), _Rec.Width, _Rec.Height - _Rec.Height \ 2)

        '获取鼠标相对于窗体坐标
        _MousePoint = Cursor.Position
        ' The screen cursor position becomes a point relative to the button window's top-left
        ' corner. For example, a cursor at (500,300) with the window at (480,290) gives (20,10),
        ' which with Height 20 lands in R2.
        DrawUtil.GetWindowRect(ctl.Handle, rect)
        _MousePoint = New Point(_MousePoint.X - rect.left, _MousePoint.Y - rect.top)

        ' An enabled strip first gets the normal look (index 4) on both halves, so a hover or
        ' press with the cursor outside both halves still shows a whole strip. In each half the
        ' combo background is drawn before the arrow so the arrow sits on top. A disabled strip
        ' instead uses index 1 everywhere, whatever m_state is.
        If ctl.Enabled = True Then
            '正常普通
            DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R1)
            DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 4), _NumericSpinUpImage.stretchMargins, R1)
            DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R2)
            DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 4), _NumericSpinDownImage.stretchMargins, R2)

            ' The state layer is painted over the base. Normal repeats the base, while hover and
            ' pressed redraw only the half under the cursor with a lower index, and the other half
            ' keeps index 4.
            Select Case m_state
                Case State.normal
                    DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R1)
                    DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 4), _NumericSpinUpImage.stretchMargins, R1)
                    DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R2)
                    DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 4), _NumericSpinDownImage.stretchMargins, R2)
                Case State.hover
                    If R1.Contains(_MousePoint) Then
                        ' Math.Min keeps each index within the image's Count: with Count 3, normal
                        ' asks for 3 instead of 4, hover for 3 and pressed for 2.
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 3), _ComboBoxImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 3), _NumericSpinUpImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R2)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 4), _NumericSpinDownImage.stretchMargins, R2)
                    ElseIf R2.Contains(_MousePoint) Then
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 4), _NumericSpinUpImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 3), _ComboBoxImage.stretchMargins, R2)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 3), _NumericSpinDownImage.stretchMargins, R2)
                    End If
                Case State.preesed
                    If R1.Contains(_MousePoint) Then
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 2), _ComboBoxImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 2), _NumericSpinUpImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R2)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 4), _NumericSpinDownImage.stretchMargins, R2)

                    ElseIf R2.Contains(_MousePoint) Then
                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 4), _ComboBoxImage.stretchMargins, R1)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 4), _NumericSpinUpImage.stretchMargins, R1)

                        DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 2), _ComboBoxImage.stretchMargins, R2)
                        DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 2), _NumericSpinDownImage.stretchMargins, R2)
                    End If
            End Select
        Else
            '不可选
            DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 1), _ComboBoxImage.stretchMargins, R1)
            DrawUtil.DrawImage(e.Graphics, _NumericSpinUpImage.Image, _NumericSpinUpImage.Count, Math.Min(_NumericSpinUpImage.Count, 1), _NumericSpinUpImage.stretchMargins, R1)
            DrawUtil.DrawImage(e.Graphics, _ComboBoxImage.Image, _ComboBoxImage.Count, Math.Min(_ComboBoxImage.Count, 1), _ComboBoxImage.stretchMargins, R2)
            DrawUtil.DrawImage(e.Graphics, _NumericSpinDownImage.Image, _NumericSpinDownImage.Count, Math.Min(_NumericSpinDownImage.Count, 1), _NumericSpinDownImage.stretchMargins, R2)
        End If

    End Sub

#Region " IDisposable Support "
    ' 检测冗余调用
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' This runs once, because later calls find disposedValue set. ReleaseHandle comes first so
        ' the window stops sending its messages here. Then every child that maps to a control has
        ' the five handlers removed; removing a handler that was never added, as on other
        ' children, has no effect.
        If Not Me.disposedValue Then
            If disposing Then
                ' 释放其他状态(托管对象)。
                Me.ReleaseHandle()
                For Each child As IntPtr In DrawUtil.GetChildWindows(_HwndMy)
                    Dim ctl As Control = Control.FromHandle(child)
                    If ctl IsNot Nothing Then
                        RemoveHandler ctl.Paint, AddressOf Btn_Paint
                        RemoveHandler ctl.MouseEnter, AddressOf Btn_OnMouseEnter
                        RemoveHandler ctl.MouseDown, AddressOf Btn_OnMouseDown
                        RemoveHandler ctl.MouseUp, AddressOf Btn_OnMouseUp
                        RemoveHandler ctl.MouseLeave, AddressOf Btn_OnMouseLeave
                    End If
                Next
                ' Only the bitmaps built by the second constructor are owned here; images passed
                ' in by the caller are left to their owner.
                If imgDown IsNot Nothing Then imgDown.Dispose()
                If imgUp IsNot Nothing Then imgUp.Dispose()
            End If

            ' 释放您自己的状态(非托管对象)。
            ' 将大型字段设置为 null。
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) skips the managed
        ' cleanup.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
