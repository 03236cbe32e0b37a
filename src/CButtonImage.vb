''' <summary>
''' Push button strip: frame 1 normal, 2 under the cursor, 3 pressed, 4 disabled. Menus and tool
''' strips use it too.
''' </summary>
Public Class CButtonImage
    Inherits CSkinStrip

    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        MyBase.New(m_img, m_stretchMargins)
    End Sub

    Sub New()
    End Sub
End Class
