''' <summary>
''' Date picker body strip, in the frame order of CComboBoxImage.
''' </summary>
Public Class CDateTimePickerImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
