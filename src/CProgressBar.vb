' Draws a skinned progress bar on top of a window's default painting. After each WM_PAINT has been
' handled normally, it draws a border, stretches the background skin over the whole window and
' adds a chunk image whose width follows the bar's Value. Both skin objects come from the
' constructor and are read on every paint.
Imports System.Xml.Serialization
Public Class CProgressBar
    Inherits NativeWindow
    Implements IDisposable

    Private _HwndMy As IntPtr '控件的Hwnd
    Private _Skin As CProgressBarImage
    Private _SkinChunk As CProgressBarChunkImage

    ''' <summary>
    ''' 构造函数中实例化重绘窗体的ProgressBar
    ''' </summary>
    Public Sub New(ByVal Hwnd As IntPtr, ByVal Skin As CProgressBarImage, ByVal SkinChunk As CProgressBarChunkImage)
        _HwndMy = Hwnd
        _Skin = Skin
        _SkinChunk = SkinChunk

        Me.AssignHandle(_HwndMy)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)

        ' Message 15 is WM_PAINT; because drawing happens after MyBase.WndProc, the skin covers
        ' whatever the default painting produced.
        Select Case m.Msg
            Case 15 '  //WM_PAINT消息
                Dim rect As DrawUtil.RECT

                DrawUtil.GetWindowRect(m.HWnd, rect)
                ' Moving the rectangle by its own top-left corner puts it at (0,0), so a window at
                ' (100,50)-(302,70) gives rec 202 wide and 20 high.
                DrawUtil.OffsetRect(rect, -rect.left, -rect.top)
                Dim rec As New Rectangle(rect.left, rect.top, rect.right - rect.left, rect.bottom - rect.top)


                Dim g As Graphics = Graphics.FromHwnd(m.HWnd)
                g.DrawRectangle(SystemPens.ControlDarkDark, rec)

                DrawUtil.DrawImage(g, _Skin.Image, _Skin.Count, Math.Min(_Skin.Count, 1), _Skin.stretchMargins, rec)

                '计算长度
                Dim PrBar As ProgressBar = CType(Control.FromHandle(m.HWnd), ProgressBar)
                ' Chunk width is (Width - 2) * Value / Maximum, inside the border. Width 202,
                ' Maximum 100 and Value 25 give 200 / 4 = 50. Value 0 divides to Infinity, so sW
                ' becomes 0.
                Dim sW As Decimal = (rec.Width - 2) / (PrBar.Maximum / PrBar.Value)


                ' A Value of 0 draws no chunk, and any positive Value up to Maximum draws it inset
                ' 1 pixel on every side, with the same rectangle in both branches. Convert.ToInt32
                ' rounds sW, so 50.25 becomes 50.
                If PrBar.Value > 0 And PrBar.Value < PrBar.Maximum Then
                    DrawUtil.DrawImage(g, _SkinChunk.Image, _SkinChunk.Count, Math.Min(_SkinChunk.Count, 1), _SkinChunk.stretchMargins, _
        New Rectangle(rec.X + 1, rec.Y + 1, Convert.ToInt32(sW), rec.Height - 2))
                ElseIf PrBar.Value = PrBar.Maximum Then
                    DrawUtil.DrawImage(g, _SkinChunk.Image, _SkinChunk.Count, Math.Min(_SkinChunk.Count, 1), _SkinChunk.stretchMargins, _
        New Rectangle(rec.X + 1, rec.Y + 1, Convert.ToInt32(sW), rec.Height - 2))
                End If
                ' A new Graphics is made from the handle on each paint and freed here.
                g.Dispose()
        End Select
    End Sub


#Region " IDisposable Support "
    ' 检测冗余调用
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' 释放其他状态(托管对象)。
            End If

            ' 释放您自己的状态(非托管对象)。
            ' 将大型字段设置为 null。
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
