' Gives a control the window background colour of a style, found through the control's handle. The
' constructor and the StyleColor setter both look the control up with Control.FromHandle and set
' its BackColor, and the setter also repaints it at once. The handle is subclassed, but WndProc
' only forwards messages and Dispose just records that it ran.
Imports System.Xml.Serialization
Imports System.Windows.Forms.Design
Public Class CPanel
    Inherits NativeWindow
    Implements IDisposable

    Private _HwndMy As IntPtr = IntPtr.Zero '控件的Hwnd
    Private _StyleColor As CStyleColor

    ''' <summary>
    ''' _CStyleColor must not be Nothing when the handle maps to a control, because its
    ''' WindowBKColor is read straight away; a handle that maps to no control skips the colour.
    ''' </summary>
    Public Sub New(ByVal HwndMy As IntPtr, ByVal _CStyleColor As CStyleColor)
        _HwndMy = HwndMy
        _StyleColor = _CStyleColor
        Dim ctl As Control = Control.FromHandle(_HwndMy)
        If Not ctl Is Nothing Then
            ctl.BackColor = StyleColor.WindowBKColor
        End If
        Me.AssignHandle(_HwndMy)
    End Sub

    Public Property StyleColor() As CStyleColor
        Get
            Return _StyleColor
        End Get
        Set(ByVal value As CStyleColor)
            _StyleColor = value
            Dim ctl As Control = Control.FromHandle(_HwndMy)
            If Not ctl Is Nothing Then
                ctl.BackColor = _StyleColor.WindowBKColor
                ctl.Refresh()
            End If
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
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
