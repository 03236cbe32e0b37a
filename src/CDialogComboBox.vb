''' <summary>
''' A native dialog's combo box, with no Control behind it, painted as CComboBox paints.
''' </summary>
Public Class CDialogComboBox
    Inherits CComboBox

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CComboBoxImage, ByVal SkinArrow As CComboBoxArrowImage)
        MyBase.New(HwndMy, Skin, SkinArrow)
    End Sub
End Class
