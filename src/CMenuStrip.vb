Public Class CMenuStrip
    Private _HwndMy As IntPtr
    Private _skin As CButtonImage
    Private _MSRENDER As clsDisMainMenuRender
    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CButtonImage)
        _HwndMy = HwndMy
        _skin = Skin
        _MSRENDER = New clsDisMainMenuRender(_skin)
        ' The handle must belong to a managed MenuStrip, or the cast or the Renderer assignment
        ' throws.
        Dim ms As MenuStrip = CType(Control.FromHandle(_HwndMy), MenuStrip)
        ms.Renderer = _MSRENDER
    End Sub
End Class
