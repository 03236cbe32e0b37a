''' <summary>
''' Check box strip: frames 1 to 4 unchecked and 5 to 8 checked, each normal, under the cursor,
''' pressed, disabled.
''' </summary>
Public Class CCheckBoxImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
