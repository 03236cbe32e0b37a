''' <summary>
''' Combo box body strip, also behind the NumericUpDown buttons: frame 1 disabled, 2 pressed, 3
''' under the cursor, 4 normal.
''' </summary>
Public Class CComboBoxImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
