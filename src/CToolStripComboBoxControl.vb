''' <summary>
''' The combo box inside a ToolStripComboBox, painted as CComboBox paints.
''' </summary>
Public Class CToolStripComboBoxControl
    Inherits CComboBox

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CComboBoxImage, ByVal SkinArrow As CComboBoxArrowImage)
        MyBase.New(HwndMy, Skin, SkinArrow)
    End Sub
End Class
