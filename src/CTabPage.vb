' Subclasses one tab page window so that, after each default WM_PAINT, the whole window is covered
' with the tab-control skin using state index Min(Count, 1). Dispose ends the subclassing by
' releasing the handle.
Imports System.Windows.Forms

Public Class CTabPage
    Inherits NativeWindow
    Implements IDisposable

    Private Const TCM_GETITEMRECT As Integer = &H130A, TCM_FIRST As Integer = &H1300

    Private _HwndButton As IntPtr
    Private _skin As CTabControlImage

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            Case 15
                MyBase.WndProc(m)
                Dim g As Graphics = Graphics.FromHwnd(m.HWnd)


                Dim windowRect As DrawUtil.RECT
                DrawUtil.GetWindowRect(m.HWnd, windowRect)
                ' GetWindowRect gives screen coordinates, and shifting by minus left and top moves
                ' the origin to 0, 0. A window at (100, 50)-(300, 250) becomes (0, 0)-(200, 200)
                ' and is drawn as Rectangle(0, 0, 200, 200).
                DrawUtil.OffsetRect(windowRect, -windowRect.left, -windowRect.top)
                DrawUtil.DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, 1), _skin.stretchMargins, New Rectangle(windowRect.left, windowRect.top, windowRect.right - windowRect.left, windowRect.bottom - windowRect.top))
                g.Dispose()

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
    Private disposedValue As Boolean = False        ' 检测冗余的调用


    ''' <summary>
    ''' 把原控件
    ''' </summary>
    ''' <param name="HwndButton">新控件的Hwnd -</param>
    Public Sub New(ByVal HwndButton As IntPtr, ByVal Skin As CTabControlImage)
        _HwndButton = HwndButton
        _skin = Skin
        AssignHandle(_HwndButton)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.ReleaseHandle()
            End If
        End If
        ' Set even without disposing, so repeated calls do nothing.
        Me.disposedValue = True
    End Sub


    ' Visual Basic 添加此代码是为了正确实现可处置模式。
#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放在上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
