Imports System.Runtime.InteropServices

''' <summary>
''' What the tests share: the shipped skin, a message pump, pixels read back from the screen, and
''' the stand-in's CallCbtHook, which plays Windows' part for the WH_CBT hook.
''' </summary>
Module TestSupport
    Public Const HCBT_CREATEWND As Integer = 3
    Public Const HCBT_ACTIVATE As Integer = 5

    <DllImport("user32.dll")> _
    Public Function CallCbtHook(ByVal code As Integer, ByVal hwnd As IntPtr, ByVal className As String) As IntPtr
    End Function

    Public ReadOnly Property SkinPath() As String
        Get
            Return IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TestSupport).Assembly.Location), "Skins", "Default.xml")
        End Get
    End Property

    ''' <summary>
    ''' The colour of frame index of a strip, read at the frame's centre.
    ''' </summary>
    Public Function FrameColor(ByVal img As Bitmap, ByVal count As Integer, ByVal index As Integer) As Color
        Dim w As Integer = img.Width \ count
        Return img.GetPixel((index - 1) * w + w \ 2, img.Height \ 2)
    End Function

    Public Sub Pump(Optional ByVal rounds As Integer = 10)
        For i As Integer = 1 To rounds
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    Public Function ScreenPixel(ByVal x As Integer, ByVal y As Integer) As Color
        Using b As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(b)
                g.CopyFromScreen(x, y, 0, 0, New Size(1, 1))
            End Using
            Return b.GetPixel(0, 0)
        End Using
    End Function

    ''' <summary>
    ''' A control painted into a bitmap, through its own Paint handlers.
    ''' </summary>
    Public Function Painted(ByVal ctl As Control) As Bitmap
        Dim b As New Bitmap(ctl.Width, ctl.Height)
        ctl.DrawToBitmap(b, New Rectangle(0, 0, ctl.Width, ctl.Height))
        Return b
    End Function

    Public Function ShownForm() As Form
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(40, 40), .Size = New Size(400, 300)}
        f.Show()
        Pump()
        Return f
    End Function

    Public Sub SameColor(ByVal expected As Color, ByVal actual As Color)
        Assert.Equal(expected.ToArgb(), actual.ToArgb())
    End Sub
End Module
