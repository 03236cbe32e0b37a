' Draws a WinForms RadioButton from a skin image instead of the system look. The constructor only
' stores the button's window handle and a CRadioButtonImage. Nothing is hooked until Add is called
' with the name "radiobutton", which switches the button to flat style and attaches Button_Paint.
' On each Paint, Button_Paint clears to the parent's background and picks a frame number from the
' pressed, hover, checked and enabled state. It hands that frame to DrawImage for a square glyph
' at the top-left, then draws the caption beside it.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class CRadioButton
    ''' <summary>
    ''' Handle given to the constructor; Add and the hover test in Button_Paint both find the
    ''' control through it.
    ''' </summary>
    Private _HwndButton As IntPtr
    ''' <summary>
    ''' Skin whose Image, Count and stretchMargins decide every painted frame; Add replaces it when
    ''' it hooks the control.
    ''' </summary>
    Private _skin As CRadioButtonImage

    Public Sub New(ByVal HwndButton As IntPtr, _
                    ByVal Skin As CRadioButtonImage)
        _HwndButton = HwndButton
        _skin = Skin
    End Sub

    Public Sub Add(ByVal name As String, _
                   ByVal Hwnd As IntPtr, _
                   ByVal skin As CRadioButtonImage)
        ' The name is lowered before comparing, so "RadioButton" matches too; any other name
        ' leaves the control untouched and keeps the old skin. Calling Add twice attaches
        ' Button_Paint twice, so each Paint draws twice.
        If name.ToLower = "radiobutton" Then
            _skin = skin

            ' The handle must belong to a managed RadioButton: another control type fails the
            ' cast, and a handle with no managed control gives Nothing, which fails on the next
            ' line.
            Dim rb As RadioButton = DirectCast(Control.FromHandle(_HwndButton), RadioButton)
            rb.FlatStyle = FlatStyle.Flat
            AddHandler rb.Paint, AddressOf Button_Paint

        End If
    End Sub

    ''' <summary>
    ''' 自定义 RadioButton
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Button_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim btn As RadioButton = DirectCast(sender, RadioButton)

        Dim rect As Rectangle = btn.ClientRectangle
        ' The glyph box is a square of the menu check width, e.g. 13 by 13 at the client's
        ' top-left when MenuCheckSize.Width is 13.
        rect = New Rectangle(rect.X, rect.Y, SystemInformation.MenuCheckSize.Width, SystemInformation.MenuCheckSize.Width)

        Dim sf As StringFormat
        sf = New StringFormat()
        With sf
            .FormatFlags = StringFormatFlags.NoWrap
            ' An ampersand in the text underlines the next character instead of being drawn.
            .HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        End With

        ' clear the button
        If Not btn.Parent Is Nothing Then
            ' Wiping the whole surface first stops the previous glyph and text from showing
            ' through the flat-style drawing.
            e.Graphics.Clear(btn.Parent.BackColor)
        End If

        ' Capture is true while the mouse is captured, as during a press. Pressed and hovered
        ' states use the same frames, 7 checked and 3 unchecked. Math.Min caps every request at
        ' Count, so a 4-frame skin shows frame 4 where 7 is asked.
        If btn.Capture Then
            If btn.Checked Then
                DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 7), _skin.stretchMargins, rect)
            Else
                DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 3), _skin.stretchMargins, rect)
            End If
        Else
            If btn.Enabled Then
                Dim r As New RECT
                GetWindowRect(_HwndButton, r)
                ' GetWindowRect gives screen coordinates, the same space as Cursor.Position, so
                ' Contains needs no conversion; the hover frame reflects where the cursor is when
                ' Paint runs.
                Dim bound As New Rectangle(r.left, r.top, r.right - r.left, r.bottom - r.top)

                If bound.Contains(Cursor.Position) Then
                    If btn.Checked Then
                        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 7), _skin.stretchMargins, rect)
                    Else
                        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 3), _skin.stretchMargins, rect)
                    End If
                Else
                    If btn.Checked Then
                        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 6), _skin.stretchMargins, rect)
                    Else
                        DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 2), _skin.stretchMargins, rect)
                    End If
                End If
            Else
                ' Gray
                If btn.Checked Then
                    DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 8), _skin.stretchMargins, rect)
                Else
                    DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 4), _skin.stretchMargins, rect)
                End If
            End If
        End If

        ' The text runs from just right of the glyph box to the client's right edge, with the
        ' box's top and height.
        DrawText(e.Graphics, New Rectangle(rect.X + SystemInformation.MenuCheckSize.Width, rect.Y, btn.ClientSize.Width - SystemInformation.MenuCheckSize.Width, rect.Height), btn.Text, btn.Font, btn.ForeColor, sf, btn.TextAlign)
        ' The StringFormat is released only after DrawText has used it.
        sf.Dispose()
    End Sub
End Class
