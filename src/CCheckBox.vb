''' <summary>
''' Paints a CheckBox from an image strip: unchecked uses frames 1 to 4 and checked 5 to 8, each
''' group normal, under the cursor, pressed and disabled. The glyph sits at the top-left with the
''' text beside it.
''' </summary>
Public Class CCheckBox
    Private _HwndButton As IntPtr
    Private _skin As CCheckBoxImage

    ''' <summary>
    ''' HwndButton must be the handle of a CheckBox control, since Add casts it without a check.
    ''' </summary>
    Public Sub New(ByVal HwndButton As IntPtr, ByVal Skin As CCheckBoxImage)
        _HwndButton = HwndButton
        _skin = Skin
    End Sub

    ''' <summary>
    ''' Any name other than "checkbox", in any letter case, is ignored. Each accepted call attaches
    ''' one more Paint handler.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CCheckBoxImage)
        If name.ToLower = "checkbox" Then
            _skin = skin
            Dim chk As CheckBox = DirectCast(Control.FromHandle(_HwndButton), CheckBox)
            chk.FlatStyle = FlatStyle.Flat
            AddHandler chk.Paint, AddressOf CheckBox_Paint
        End If
    End Sub

    Private Sub CheckBox_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim chk As CheckBox = DirectCast(sender, CheckBox)
        Dim size As Integer = SystemInformation.MenuCheckSize.Width
        Dim rect As New Rectangle(0, 0, size, size)
        Dim frame As Integer = CButton.StateFrame(chk.Handle) + If(chk.Checked, 4, 0)
        Dim sf As New StringFormat()
        sf.FormatFlags = StringFormatFlags.NoWrap
        sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show

        ' Clearing with the parent's colour wipes the previous glyph and text.
        If chk.Parent IsNot Nothing Then
            e.Graphics.Clear(chk.Parent.BackColor)
        End If
        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, frame), _skin.stretchMargins, rect)
        DrawText(e.Graphics, New Rectangle(size, 0, chk.ClientSize.Width - size, size), chk.Text, chk.Font, chk.ForeColor, sf, chk.TextAlign)
    End Sub
End Class
