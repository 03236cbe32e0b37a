''' <summary>
''' Caption close button strip: frame 1 normal, 2 under the cursor, 4 pressed.
''' </summary>
Public Class CCloseButton
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
