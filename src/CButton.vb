''' <summary>
''' Paints a Button from an image strip: frame 1 normal, 2 under the cursor, 3 pressed and 4
''' disabled, with the button's text over it.
''' </summary>
Public Class CButton
    Private _HwndButton As IntPtr
    Private _skin As CButtonImage

    ''' <summary>
    ''' HwndButton must be the handle of a Button control, since Add casts it without a check.
    ''' </summary>
    Public Sub New(ByVal HwndButton As IntPtr, ByVal Skin As CButtonImage)
        _HwndButton = HwndButton
        _skin = Skin
    End Sub

    ''' <summary>
    ''' Any name other than "button", in any letter case, is ignored. Each accepted call attaches
    ''' one more Paint handler.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CButtonImage)
        If name.ToLower = "button" Then
            _skin = skin
            Dim btn As Button = DirectCast(Control.FromHandle(_HwndButton), Button)
            btn.FlatStyle = FlatStyle.Flat
            AddHandler btn.Paint, AddressOf Button_Paint
        End If
    End Sub

    ''' <summary>
    ''' 1 normal, 2 under the cursor, 3 pressed, 4 disabled. A window with a Control behind it is
    ''' pressed while the control holds mouse capture; any other window is read through Win32 calls
    ''' only, pressed while the left button is down over it.
    ''' </summary>
    Friend Shared Function StateFrame(ByVal hwnd As IntPtr) As Integer
        Dim ctl As Control = Control.FromHandle(hwnd)
        Dim r As New RECT
        ' GetWindowRect and Cursor.Position are both in screen coordinates.
        GetWindowRect(hwnd, r)
        Dim hot As Boolean = Rectangle.FromLTRB(r.left, r.top, r.right, r.bottom).Contains(Cursor.Position)
        If ctl IsNot Nothing Then
            If Not ctl.Enabled Then Return 4
            If ctl.Capture Then Return 3
        Else
            If IsWindowEnabled(hwnd) = 0 Then Return 4
            If hot AndAlso GetKeyState(1) < 0 Then Return 3 ' VK_LBUTTON
        End If
        Return If(hot, 2, 1)
    End Function

    Private Sub Button_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        Dim sf As New StringFormat()
        sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show

        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, StateFrame(btn.Handle)), _skin.stretchMargins, btn.ClientRectangle)
        DrawText(e.Graphics, btn.ClientRectangle, btn.Text, btn.Font, If(btn.Enabled, btn.ForeColor, SystemColors.GrayText), sf, btn.TextAlign)
    End Sub
End Class
