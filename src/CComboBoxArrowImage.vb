''' <summary>
''' Combo box drop-down button strip, in the frame order of CComboBoxImage.
''' </summary>
Public Class CComboBoxArrowImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
