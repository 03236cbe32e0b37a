' Finds the ToolStrip that owns the given handle and makes a clsDisMainMenuRender built from the
' supplied skin its renderer, keeping that renderer in a field.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms


Public Class CToolStrip

    Private _HwndMy As IntPtr
    Private _skin As CButtonImage

    Private _MSRENDER As clsDisMainMenuRender

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CButtonImage)
        _HwndMy = HwndMy
        _skin = Skin
        _MSRENDER = New clsDisMainMenuRender(_skin)
        Dim strip As ToolStrip = CType(ToolStrip.FromHandle(_HwndMy), ToolStrip)
        strip.Renderer = _MSRENDER

    End Sub




End Class
