''' <summary>
''' Skin strip read from the skin file; see CSkinStrip.
''' </summary>
Public Class CCheckBoxImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
