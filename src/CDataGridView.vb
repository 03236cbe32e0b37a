''' <summary>
''' Draws a DataGridView's column headers, and the corner cell beside them, from the list view
''' strip as CListView draws its header: frame 1, or 4 when the grid is disabled, with the
''' header's own content over it.
''' </summary>
Public Class CDataGridView
    Private _HwndMy As IntPtr
    Private _Skin As CListViewImage

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CListViewImage)
        _HwndMy = HwndMy
        _Skin = Skin
        Dim grid As DataGridView = DirectCast(Control.FromHandle(_HwndMy), DataGridView)
        AddHandler grid.CellPainting, AddressOf OnCellPainting
    End Sub

    Private Sub OnCellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex = -1 Then
            Dim grid As DataGridView = DirectCast(sender, DataGridView)
            DrawImage(e.Graphics, _Skin.Image, _Skin.Count, Math.Min(_Skin.Count, If(grid.Enabled, 1, 4)), _Skin.stretchMargins, e.CellBounds)
            e.PaintContent(e.CellBounds)
            e.Handled = True
        End If
    End Sub
End Class
