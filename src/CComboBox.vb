Imports System.Text

''' <summary>
''' Subclasses a combo box window by its handle and, after the default WM_PAINT, paints the body
''' and the drop-down button from the strips with the text over them. Frames are chosen as
''' CNumericUpDown chooses them for the same images: 4 normal, 3 under the cursor, 2 pressed and 1
''' disabled. Painting goes through Win32 calls, so a window with no Control behind it is painted
''' too; its text then comes from GetWindowText.
''' </summary>
Public Class CComboBox
    Inherits NativeWindow

    Private Const WM_PAINT As Integer = &HF

    Private _HwndMy As IntPtr
    Private _skin As CSkinStrip
    Private _skinArrow As CSkinStrip

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CComboBoxImage, ByVal SkinArrow As CComboBoxArrowImage)
        Me.New(HwndMy, CType(Skin, CSkinStrip), CType(SkinArrow, CSkinStrip))
    End Sub

    ''' <summary>
    ''' For the wrappers that paint the same way from other strips.
    ''' </summary>
    Protected Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CSkinStrip, ByVal SkinArrow As CSkinStrip)
        _HwndMy = HwndMy
        _skin = Skin
        _skinArrow = SkinArrow
        Me.AssignHandle(_HwndMy)
    End Sub

    ''' <summary>
    ''' Any name other than "combobox", in any letter case, is ignored. The new strips show from
    ''' the next paint.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CComboBoxImage, ByVal skinArrow As CComboBoxArrowImage)
        If name.ToLower = "combobox" Then
            _skin = skin
            _skinArrow = skinArrow
            RedrawWindow(_HwndMy, IntPtr.Zero, IntPtr.Zero, &H101UI) ' RDW_INVALIDATE Or RDW_UPDATENOW
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_PAINT Then
            PaintSkin()
        End If
    End Sub

    Private Sub PaintSkin()
        Dim r As New RECT
        If GetWindowRect(_HwndMy, r) = 0 Then Return
        Dim bounds As New Rectangle(0, 0, r.right - r.left, r.bottom - r.top)
        Dim buttonWidth As Integer = SystemInformation.VerticalScrollBarWidth
        Dim button As New Rectangle(bounds.Right - buttonWidth - 2, 2, buttonWidth, bounds.Height - 4)
        Dim frame As Integer = 5 - CButton.StateFrame(_HwndMy)

        Dim ctl As Control = Control.FromHandle(_HwndMy)
        Dim text As String, font As Font, color As Color
        If ctl IsNot Nothing Then
            text = ctl.Text
            font = ctl.Font
            color = ctl.ForeColor
        Else
            Dim sb As New StringBuilder(256)
            GetWindowText(_HwndMy, sb, sb.Capacity)
            text = sb.ToString()
            font = SystemFonts.MessageBoxFont
            color = SystemColors.WindowText
        End If

        Dim hdc As IntPtr = GetDC(_HwndMy)
        If hdc = IntPtr.Zero Then Return
        Using g As Graphics = Graphics.FromHdc(hdc), sf As New StringFormat(StringFormatFlags.NoWrap)
            DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, frame), _skin.stretchMargins, bounds)
            DrawImage(g, _skinArrow.Image, _skinArrow.Count, Math.Min(_skinArrow.Count, frame), _skinArrow.stretchMargins, button)
            DrawText(g, Rectangle.FromLTRB(3, 0, button.Left - 1, bounds.Bottom), text, font, color, sf, ContentAlignment.MiddleLeft)
        End Using
        ReleaseDC(_HwndMy, hdc)
    End Sub
End Class
