' Takes over painting of a ListView by turning on owner drawing and handling its column header,
' item and sub-item draw events. Header cells, and the strip to the right of the last column, are
' painted from the list view skin, in a state chosen by selection or focus and by Enabled.
' Selected rows get a gradient, and when check boxes are on, a skinned box and the item text are
' drawn by hand. Header geometry comes from the native header window through HDM_GETITEMRECT.
Imports System.Runtime.InteropServices

Public Class CListView
    Inherits NativeWindow
    Implements IDisposable

    ''' <summary>
    ''' These are Win32 message numbers: LVM_GETHEADER returns the header control's handle, and
    ''' HDM_GETITEMRECT fills a RECT with a column's bounds in header coordinates.
    ''' </summary>
    Private Const LVM_FIRST As Integer = &H1000
    Private Const LVM_GETHEADER As Integer = LVM_FIRST + 31
    Private Const HDM_FIRST As Integer = &H1200
    Private Const HDM_GETITEMRECT As Integer = HDM_FIRST + 7
    Private Const HDM_GETITEMDROPDOWNRECT As Integer = HDM_FIRST + 25

    Private MSG_HANDLED As IntPtr
    Private _HwndMy As IntPtr
    Private _Skin As CListViewImage
    Private _SkinCheckBox As CCheckBoxImage
    Private _HwndHeader As IntPtr

    ''' <summary>
    ''' HwndMy must be the handle of a ListView control. It is switched to owner drawing, and its
    ''' header, rows and sub-items are then drawn by the handlers below.
    ''' </summary>
    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CListViewImage, ByVal SkinCheckBox As CCheckBoxImage)
        _HwndMy = HwndMy
        _Skin = Skin
        _SkinCheckBox = SkinCheckBox
        ' The header handle is read once here and reused by every header paint; it is not read
        ' again later.
        _HwndHeader = DrawUtil.SendMessage(_HwndMy, LVM_GETHEADER, 0, 0)

        ' DirectCast throws if the handle belongs to another kind of control, and a handle with no
        ' managed control gives Nothing, which makes the next line fail.
        Dim lv As ListView = DirectCast(Control.FromHandle(_HwndMy), ListView)
        ' The three Draw events are raised only while OwnerDraw is True.
        lv.OwnerDraw = True
        AddHandler lv.DrawColumnHeader, AddressOf OnDrawColumnHeader
        AddHandler lv.DrawItem, AddressOf OnDrawItem
        AddHandler lv.DrawSubItem, AddressOf OnDrawSubItem
        Me.AssignHandle(_HwndMy)
    End Sub

#Region "CheckBox control for LsitView Listener"

    Private Sub OnDrawColumnHeader(ByVal sender As Object, ByVal e As DrawListViewColumnHeaderEventArgs)
        Dim myListView As ListView = sender
        Dim hdc As IntPtr = DrawUtil.GetDC(Me._HwndHeader)
        Dim g As Graphics = Graphics.FromHdc(hdc)
        Dim rectItem As New DrawUtil.RECT
        DrawUtil.SendMessage(Me._HwndHeader, HDM_GETITEMRECT, e.ColumnIndex, rectItem)

        Dim rectImg As Rectangle = Rectangle.FromLTRB(rectItem.left, rectItem.top, rectItem.right, rectItem.bottom)

        ' Draw the header
        If (e.State And DrawItemState.Selected) Or (e.State And DrawItemState.Focus) Then
            ' The state flags are combined as integers, so the first branch runs when either
            ' Selected or Focus is set. The states used are 2 for focused and enabled, 3 for
            ' focused and disabled, 1 for normal and enabled, and 4 for normal and disabled.
            ' Math.Min caps each at Count; with Count 3, for example, request 4 becomes 3.
            Select Case myListView.Enabled
                Case True
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 2), Me._Skin.stretchMargins, rectImg)
                    e.DrawText()
                Case Else
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 3), Me._Skin.stretchMargins, rectImg)
                    e.DrawText()
            End Select
        Else
            Select Case myListView.Enabled
                Case True
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 1), Me._Skin.stretchMargins, rectImg)
                    e.DrawText()
                Case Else
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 4), Me._Skin.stretchMargins, rectImg)
                    e.DrawText()
            End Select
        End If

        ''''' draw the last column extended space
        Dim rectLast As New DrawUtil.RECT
        ' The area past the last column has no column, so it gets no event of its own. It is
        ' repainted during each column's event; for example, if the last column ends at 300 and
        ' Bounds.Right is 420, a strip 120 wide is filled from x 300.
        DrawUtil.SendMessage(Me._HwndHeader, HDM_GETITEMRECT, myListView.Columns.Count - 1, rectLast)
        Dim rectListView As Rectangle = myListView.Bounds
        If rectLast.right < rectListView.Right Then
            Dim rectTotal As Rectangle = New Rectangle(rectLast.right, rectLast.top, rectListView.Right - rectLast.right, rectLast.bottom - rectLast.top)
            Select Case myListView.Enabled
                Case True
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 1), Me._Skin.stretchMargins, rectTotal)
                Case Else
                    DrawUtil.DrawImage(e.Graphics, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 4), Me._Skin.stretchMargins, rectTotal)
            End Select
        End If
        g.Dispose()
        DrawUtil.ReleaseDC(Me._HwndHeader, hdc)
    End Sub

    Private Sub OnDrawItem(ByVal sender As Object, ByVal e As DrawListViewItemEventArgs)
        ' Selected rows are filled with a vertical gradient, ControlDark at the top and White at
        ' the bottom, before anything else is drawn.
        If e.Item.Selected Then
            Using brush As New System.Drawing.Drawing2D.LinearGradientBrush(e.Bounds, System.Drawing.Color.FromKnownColor(Drawing.KnownColor.ControlDark), Color.White, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(brush, e.Bounds)
            End Using
        End If

        ' Create image rect & body rect
        Dim myListView As ListView = sender
        Dim rectItem As Rectangle = myListView.GetItemRect(e.ItemIndex)
        ' The box sits 4 pixels in from the row's left edge and is 14 high. It is 15 wide, or the
        ' width of column 0 when that is 15 or less, so a first column 10 wide gives a box 10
        ' wide.
        Dim rectImg As New Rectangle(rectItem.X + 4, rectItem.Y, IIf(myListView.Columns(0).Width <= 15, myListView.Columns(0).Width, 15), 14)

        If myListView.CheckBoxes Then
            ' Draw the check box image
            If e.Item.ListView.Enabled = True Then
                ' Enabled rows use state 5 when checked and 1 when not; disabled rows use 8 and 4.
                ' Each is capped at the check box skin's Count.
                If myListView.Items(e.ItemIndex).Checked Then
                    DrawUtil.DrawImage(e.Graphics, Me._SkinCheckBox.Image, Me._SkinCheckBox.Count, Math.Min(Me._SkinCheckBox.Count, 5), Me._SkinCheckBox.stretchMargins, rectImg)
                Else
                    DrawUtil.DrawImage(e.Graphics, Me._SkinCheckBox.Image, Me._SkinCheckBox.Count, Math.Min(Me._SkinCheckBox.Count, 1), Me._SkinCheckBox.stretchMargins, rectImg)
                End If
            Else
                If myListView.Items(e.ItemIndex).Checked Then
                    DrawUtil.DrawImage(e.Graphics, Me._SkinCheckBox.Image, Me._SkinCheckBox.Count, Math.Min(Me._SkinCheckBox.Count, 8), Me._SkinCheckBox.stretchMargins, rectImg)
                Else
                    DrawUtil.DrawImage(e.Graphics, Me._SkinCheckBox.Image, Me._SkinCheckBox.Count, Math.Min(Me._SkinCheckBox.Count, 4), Me._SkinCheckBox.stretchMargins, rectImg)
                End If
            End If

            ' Draw text, we draw it here because the subitem event beat then we can ignore the subitem control
            Dim rectBody As New Rectangle(rectImg.Right + 4, CType(rectImg.Y + ((rectItem.Height - rectImg.Height) / 2), Int32), e.Item.Bounds.Width - rectImg.Width - 4, rectItem.Height)

            Dim sf As StringFormat = New StringFormat()
            With sf
                .FormatFlags = StringFormatFlags.NoWrap
                .HotkeyPrefix = Drawing.Text.HotkeyPrefix.None
            End With

            ' The text starts 4 pixels right of the box, moved down by (row height - 14) / 2,
            ' which is 3 for a row 20 high. It is left out when column 0 is too narrow: with a
            ' width of 20 the box is 15 wide and 20 is not above 23, so only the box shows.
            If myListView.Columns(0).Width > rectImg.Width + 8 Then
                DrawUtil.DrawText(e.Graphics, rectBody, e.Item.Text, e.Item.Font, e.Item.ForeColor, sf, ContentAlignment.MiddleLeft)
            End If
            sf.Dispose()
        Else
            e.DrawText()
        End If
    End Sub

    Private Sub OnDrawSubItem(ByVal sender As Object, ByVal e As DrawListViewSubItemEventArgs)
        ' Column 0 is skipped because OnDrawItem has already drawn its text.
        If e.ColumnIndex <> 0 Then
            e.DrawText()
        End If
    End Sub

    ' Draw Header
    Private Sub DrawHeader()
        ' Paints the outer frame and every header cell through Graphics objects made from the
        ' window handles, outside any draw event.
        Dim myLv As ListView = Control.FromHandle(Me._HwndMy)
        ' Get the column count
        Dim columnCount As Integer = myLv.Columns.Count

        Dim listViewGraphics As Graphics
        Dim header As Graphics

        ' Draw the listview
        Dim clientRect As New DrawUtil.RECT
        DrawUtil.GetWindowRect(Me._HwndMy, clientRect)
        ' GetWindowRect gives screen coordinates. Shifting by the top-left corner moves the
        ' rectangle to the origin, so a window at (100,50)-(400,250) becomes (0,0)-(300,200).
        DrawUtil.OffsetRect(clientRect, -clientRect.left, -clientRect.top)

        Dim rectClient As Rectangle = Rectangle.FromLTRB(clientRect.left, clientRect.top, clientRect.right, clientRect.bottom)
        listViewGraphics = Graphics.FromHwnd(Me._HwndMy)
        ' Dark lines on the left and bottom and light lines on the top and right form the frame.
        ' Subtracting 1 keeps them on the last pixel row and column.
        listViewGraphics.DrawLine(SystemPens.ControlDark, rectClient.X, rectClient.Y + 1, rectClient.X, rectClient.Height - 1)
        listViewGraphics.DrawLine(SystemPens.ControlDark, rectClient.X, rectClient.Height - 1, rectClient.Width - 1, rectClient.Height - 1)
        listViewGraphics.DrawLine(SystemPens.ControlLight, rectClient.X, rectClient.Y, rectClient.Width - 1, rectClient.Y)
        listViewGraphics.DrawLine(SystemPens.ControlLight, rectClient.Width - 1, rectClient.Y, rectClient.Width - 1, rectClient.Height - 1)
        listViewGraphics.Dispose()

        ' Draw the header
        header = Graphics.FromHwnd(Me._HwndHeader)

        ' Loop through all columns & draw the theme sensitive headers
        Dim rectItem As New DrawUtil.RECT
        ' Each cell gets the normal state 1 and a dark divider at its right edge. After the loop,
        ' rectItem still holds the last column's bounds, which the strip below starts from.
        For columnIndex As Integer = 0 To columnCount - 1
            DrawUtil.SendMessage(Me._HwndHeader, HDM_GETITEMRECT, columnIndex, rectItem)
            Dim rectImg As Rectangle = Rectangle.FromLTRB(rectItem.left, rectItem.top, rectItem.right, rectItem.bottom)
            DrawUtil.DrawImage(header, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 1), Me._Skin.stretchMargins, rectImg)
            header.DrawLine(SystemPens.ControlDarkDark, rectImg.X + rectImg.Width, rectImg.Y, rectImg.X + rectImg.Width, rectImg.Y + rectImg.Height)
        Next

        ''''' draw the last column extended space
        If rectItem.right < rectClient.Right Then
            Dim rectTotal As Rectangle = New Rectangle(rectItem.right, rectItem.top, rectClient.Right - rectItem.right, rectItem.bottom - rectItem.top)
            DrawUtil.DrawImage(header, Me._Skin.Image, Me._Skin.Count, Math.Min(Me._Skin.Count, 1), Me._Skin.stretchMargins, rectTotal)
        End If
        header.Dispose()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
    End Sub

#End Region

    ''' <summary>
    ''' Reads the window style bits and tests WS_HSCROLL, which is set while the horizontal scroll
    ''' bar is shown.
    ''' </summary>
    Private Function hasHorizontal() As Boolean
        Dim styles As Long = DrawUtil.GetWindowLong(Me._HwndMy, DrawUtil.GWL_STYLE)
        Return (styles And DrawUtil.WS_HSCROLL) = DrawUtil.WS_HSCROLL
    End Function

    Private Function hasSizer() As Boolean
        Return hasHorizontal AndAlso hasVertical
    End Function

    Private Function hasVertical() As Boolean
        Dim styles As Long = DrawUtil.GetWindowLong(Me._HwndMy, DrawUtil.GWL_STYLE)
        Return (styles And DrawUtil.WS_VSCROLL) = DrawUtil.WS_VSCROLL
    End Function

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes every call after the first do nothing.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ' To detect redundant calls
    Private disposedValue As Boolean = False

End Class
