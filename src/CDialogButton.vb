Imports System.Text

''' <summary>
''' Subclasses a native dialog's button, which has no Control behind it, and after the default
''' WM_PAINT paints it from the button strip with its window text, through Win32 calls only:
''' frame 1 normal, 2 under the cursor, 3 pressed, 4 disabled.
''' </summary>
Public Class CDialogButton
    Inherits NativeWindow

    Private Const WM_PAINT As Integer = &HF

    Private _HwndMy As IntPtr
    Private _skin As CButtonImage

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CButtonImage)
        _HwndMy = HwndMy
        _skin = Skin
        Me.AssignHandle(_HwndMy)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_PAINT Then
            Dim r As New RECT
            If GetWindowRect(_HwndMy, r) = 0 Then Return
            Dim bounds As New Rectangle(0, 0, r.right - r.left, r.bottom - r.top)
            Dim text As New StringBuilder(256)
            GetWindowText(_HwndMy, text, text.Capacity)

            Dim hdc As IntPtr = GetDC(_HwndMy)
            If hdc = IntPtr.Zero Then Return
            Using g As Graphics = Graphics.FromHdc(hdc), sf As New StringFormat()
                sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
                DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, CButton.StateFrame(_HwndMy)), _skin.stretchMargins, bounds)
                DrawText(g, bounds, text.ToString(), SystemFonts.MessageBoxFont, SystemColors.ControlText, sf, ContentAlignment.MiddleCenter)
            End Using
            ReleaseDC(_HwndMy, hdc)
        End If
    End Sub
End Class
