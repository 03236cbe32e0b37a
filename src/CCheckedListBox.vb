''' <summary>
''' Subclasses a CheckedListBox and, after the default WM_PAINT, draws the check boxes of its items
''' from the check box strip: 1 unchecked and 5 checked, 4 and 8 when disabled.
''' </summary>
Public Class CCheckedListBox
    Inherits NativeWindow

    Private Const WM_PAINT As Integer = &HF

    Private _HwndMy As IntPtr
    Private _skin As CCheckBoxImage

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CCheckBoxImage)
        _HwndMy = HwndMy
        _skin = Skin
        Me.AssignHandle(_HwndMy)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_PAINT Then
            Dim list As CheckedListBox = DirectCast(Control.FromHandle(_HwndMy), CheckedListBox)
            Dim size As Integer = SystemInformation.MenuCheckSize.Width
            Using g As Graphics = Graphics.FromHwnd(_HwndMy)
                ' The glyph sits at the left of each item, centred on its height.
                For i As Integer = list.TopIndex To list.Items.Count - 1
                    Dim item As Rectangle = list.GetItemRectangle(i)
                    If item.Top >= list.ClientSize.Height Then Exit For
                    Dim box As New Rectangle(item.Left + 1, item.Top + (item.Height - size) \ 2, size, size)
                    Dim frame As Integer = If(list.GetItemChecked(i), 5, 1) + If(list.Enabled, 0, 3)
                    DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, frame), _skin.stretchMargins, box)
                Next
            End Using
        End If
    End Sub
End Class
