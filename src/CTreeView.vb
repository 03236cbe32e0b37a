''' <summary>
''' Subclasses a TreeView and, after the default WM_PAINT, draws the check boxes of its visible
''' nodes from the check box strip: 1 unchecked and 5 checked, 4 and 8 when disabled.
''' </summary>
Public Class CTreeView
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
            Dim tree As TreeView = DirectCast(Control.FromHandle(_HwndMy), TreeView)
            If tree.CheckBoxes Then
                Using g As Graphics = Graphics.FromHwnd(_HwndMy)
                    DrawChecks(g, tree, tree.Nodes)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' The box is square, as high as the glyph Windows draws, just left of the node's icon or, with
    ''' no image list, of its text.
    ''' </summary>
    Private Sub DrawChecks(ByVal g As Graphics, ByVal tree As TreeView, ByVal nodes As TreeNodeCollection)
        Dim size As Integer = SystemInformation.MenuCheckSize.Width
        Dim iconWidth As Integer = If(tree.ImageList Is Nothing, 0, tree.ImageList.ImageSize.Width)
        For Each node As TreeNode In nodes
            If node.IsVisible Then
                Dim b As Rectangle = node.Bounds
                Dim box As New Rectangle(b.Left - iconWidth - size - 3, b.Top + (b.Height - size) \ 2, size, size)
                Dim frame As Integer = If(node.Checked, 5, 1) + If(tree.Enabled, 0, 3)
                DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, frame), _skin.stretchMargins, box)
            End If
            If node.IsExpanded Then
                DrawChecks(g, tree, node.Nodes)
            End If
        Next
    End Sub
End Class
