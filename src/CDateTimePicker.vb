''' <summary>
''' A DateTimePicker, painted as CComboBox paints, from the date picker strips.
''' </summary>
Public Class CDateTimePicker
    Inherits CComboBox

    Public Sub New(ByVal HwndMy As IntPtr, ByVal Skin As CDateTimePickerImage, ByVal SkinArrow As CDateTimePickerArrowImage)
        MyBase.New(HwndMy, Skin, SkinArrow)
    End Sub
End Class
