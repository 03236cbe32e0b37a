Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' A WH_CBT hook on the current thread. It raises WindowCreated when a window is created and
''' WindowActivated when one is about to be activated, then passes the call on.
''' </summary>
Public Class CWin32CBTHook
    Private Const WH_CBT As Integer = 5
    Private Const HCBT_CREATEWND As Integer = 3
    Private Const HCBT_ACTIVATE As Integer = 5

    Private Delegate Function HookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <DllImport("user32.dll")> _
    Private Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As HookProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' The window a hook call is about: its handle and class name. Dialogs have class "#32770".
    ''' </summary>
    Public Class CbtEventArgs
        Inherits EventArgs

        Public ReadOnly Property Handle As IntPtr
        Public ReadOnly Property ClassName As String
        Public ReadOnly Property IsDialogWindow As Boolean

        Public Sub New(ByVal hwnd As IntPtr, ByVal className As String)
            Me.Handle = hwnd
            Me.ClassName = className
            Me.IsDialogWindow = (className = "#32770")
        End Sub
    End Class

    Public Event WindowCreated As EventHandler(Of CbtEventArgs)
    Public Event WindowActivated As EventHandler(Of CbtEventArgs)

    ''' <summary>
    ''' Kept in a field so the delegate lives as long as the hook that calls it.
    ''' </summary>
    Private _proc As HookProc
    Private _hook As IntPtr = IntPtr.Zero

    Public Sub InstallHook()
        _proc = AddressOf CbtProc
#Disable Warning BC40000 ' the native id of this thread is what the hook needs
        _hook = SetWindowsHookEx(WH_CBT, _proc, IntPtr.Zero, AppDomain.GetCurrentThreadId())
#Enable Warning BC40000
    End Sub

    ''' <summary>
    ''' A second call, or one with no hook set, does nothing.
    ''' </summary>
    Public Sub UnInstallHook()
        If _hook <> IntPtr.Zero Then
            UnhookWindowsHookEx(_hook)
            _hook = IntPtr.Zero
        End If
    End Sub

    Private Function CbtProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        If nCode = HCBT_CREATEWND OrElse nCode = HCBT_ACTIVATE Then
            Dim name As New StringBuilder(256)
            GetClassName(wParam, name, name.Capacity)
            Dim e As New CbtEventArgs(wParam, name.ToString())
            If nCode = HCBT_CREATEWND Then
                RaiseEvent WindowCreated(Me, e)
            Else
                RaiseEvent WindowActivated(Me, e)
            End If
        End If
        Return CallNextHookEx(_hook, nCode, wParam, lParam)
    End Function
End Class
