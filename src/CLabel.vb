' Subclasses an existing label window handle and gives it a background colour from a CStyleColor.
' The constructor and the StyleColor setter copy WindowBKColor into the BackColor of the control
' behind the handle, and AssignHandle sends messages through a WndProc that passes them on
' unchanged. When StyleColor changes later, the setter also calls Refresh, so the label repaints
' in the new colour at once.
Imports System.Runtime.InteropServices
Public Class CLabel
    Inherits NativeWindow
    Implements IDisposable

    Private _HwndMy As IntPtr = IntPtr.Zero
    Private _StyleColor As CStyleColor

    Public Sub New(ByVal HwndMy As System.IntPtr, ByVal _CStyleColor As CStyleColor)
        Me._HwndMy = HwndMy
        Me._StyleColor = _CStyleColor

        ' With no Windows Forms control behind the handle, FromHandle gives Nothing and the colour
        ' is left alone, but subclassing still follows.
        Dim ctl As Windows.Forms.Control = Windows.Forms.Control.FromHandle(Me._HwndMy)
        If ctl IsNot Nothing Then
            ctl.BackColor = Me.StyleColor.WindowBKColor
        End If

        Me.AssignHandle(Me._HwndMy)
    End Sub

    Public Property StyleColor() As CStyleColor
        Get
            Return Me._StyleColor
        End Get
        Set(ByVal Value As CStyleColor)
            Me._StyleColor = Value
            Dim ctl As Windows.Forms.Control = Windows.Forms.Control.FromHandle(Me._HwndMy)
            If ctl IsNot Nothing Then
                ctl.BackColor = Me._StyleColor.WindowBKColor
                ctl.Refresh()
            End If
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Later calls do nothing, so the handle is released at most once.
        If Not Me.disposedValue Then
            If disposing Then
                Me.ReleaseHandle()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ' To detect redundant calls
    Private disposedValue As Boolean = False

End Class
