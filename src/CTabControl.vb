' Subclasses an existing TabControl window and repaints its tab headers with skin images. The
' constructor wraps each current tab page in a CTabPage subclass, keyed by page handle, then takes
' over the control's messages with AssignHandle. On WM_PAINT the default drawing runs first; then
' the client area is filled with the parent's colour, and each header is drawn from _skinTabPage
' with its caption. Add hooks the Paint and DrawItem events to draw _skin, and Dispose releases
' the control and its pages and unhooks those events.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Public Class CTabControl
    Inherits NativeWindow
    Implements IDisposable

    ''' <summary>
    ''' TCM_GETITEMRECT equals TCM_FIRST + 10; it asks the tab control for one tab's header
    ''' rectangle in client coordinates.
    ''' </summary>
    Private Const TCM_GETITEMRECT As Integer = &H130A, TCM_FIRST As Integer = &H1300

    Private _HwndButton As IntPtr
    Private _skin As CTabControlImage
    Private _skinTabPage As CTabPageImage
    ''' <summary>
    ''' Filled only in the constructor, with one page subclass per tab page handle.
    ''' </summary>
    Private _OTabPage As Dictionary(Of IntPtr, CTabPage)

    <DllImport("user32.dll")>
    Private Shared Function EnumChildWindows(ByVal window As IntPtr, ByVal callback As EnumWindowProc, ByVal i As IntPtr) As Boolean
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            ' Message 15 is WM_PAINT. The base handler runs first so the skin is painted over the
            ' control's finished drawing.
            Case 15
                MyBase.WndProc(m)
                Dim g As Graphics = Graphics.FromHwnd(m.HWnd)
                Dim tabs As TabControl = CType(Control.FromHandle(m.HWnd), TabControl)
                If tabs.Parent IsNot Nothing Then
                    Using cg As Graphics = tabs.CreateGraphics(), brush As New SolidBrush(tabs.Parent.BackColor)
                        cg.FillRectangle(brush, tabs.ClientRectangle)
                    End Using
                End If
                Dim windowRect As DrawUtil.RECT
                DrawUtil.GetWindowRect(m.HWnd, windowRect)
                DrawUtil.OffsetRect(windowRect, -windowRect.left, -windowRect.top)


                Dim r As DrawUtil.RECT
                For i = 0 To tabs.TabPages.Count - 1
                    ' Fills r with tab i's header rectangle. Right and bottom are exclusive, so r
                    ' = (2, 2, 80, 22) becomes Rectangle(2, 2, 78, 20) below.
                    DrawUtil.SendMessage(m.HWnd, TCM_GETITEMRECT, i, r)

                    ' The fourth DrawImage argument is a state index capped by Count. With Count 3
                    ' the selected tab uses 2 and the others use 1; with Count 1 both use 1.
                    If tabs.SelectedIndex = i Then
                        DrawUtil.DrawImage(g, _skinTabPage.Image, _skinTabPage.Count, Math.Min(_skinTabPage.Count, 2), _skinTabPage.stretchMargins, New Rectangle(r.left, r.top, r.right - r.left, r.bottom - r.top))

                    Else
                        DrawUtil.DrawImage(g, _skinTabPage.Image, _skinTabPage.Count, Math.Min(_skinTabPage.Count, 1), _skinTabPage.stretchMargins, New Rectangle(r.left, r.top, r.right - r.left, r.bottom - r.top))

                    End If
                    Dim KFormat As New StringFormat
                    With KFormat
                        ' Top and bottom tabs keep the caption on one line, and left and right
                        ' tabs draw it vertically. HotkeyPrefix.Show underlines the character
                        ' after an ampersand.
                        If tabs.Alignment = TabAlignment.Bottom Or tabs.Alignment = TabAlignment.Top Then
                            .FormatFlags = StringFormatFlags.NoWrap
                        ElseIf tabs.Alignment = TabAlignment.Left Or tabs.Alignment = TabAlignment.Right Then
                            .FormatFlags = StringFormatFlags.DirectionVertical
                        End If
                        .HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
                    End With

                    DrawUtil.DrawText(g, New Rectangle(r.left, r.top, r.right - r.left, r.bottom - r.top), tabs.TabPages(i).Text, tabs.TabPages(i).Font, tabs.TabPages(i).ForeColor, KFormat, ContentAlignment.MiddleCenter)
                    KFormat.Dispose()
                Next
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
    Public Sub New(ByVal HwndButton As IntPtr, ByVal Skin As CTabControlImage, ByVal SkinTabPage As CTabPageImage)
        _HwndButton = HwndButton
        _skin = Skin
        _skinTabPage = SkinTabPage
        ' The handle must belong to a TabControl. Reading page.Handle creates a page's handle if
        ' it has none yet.
        Dim Otabcontrol As TabControl = CType(TabControl.FromHandle(_HwndButton), TabControl)
        If (_OTabPage Is Nothing) Then
            _OTabPage = New Dictionary(Of IntPtr, CTabPage)()
        End If
        For Each page As TabPage In Otabcontrol.TabPages
            _OTabPage.Add(page.Handle, New CTabPage(page.Handle, _skin))
            page.Refresh()
        Next

        AssignHandle(_HwndButton)
    End Sub
    Public Sub Add(name As String, Hwnd As IntPtr, skin As CTabControlImage)
        ' Only the name tabcontrol, in any letter case, has an effect.
        If name.ToLower = "tabcontrol" Then
            _skin = skin

            Dim tabs As TabControl = CType(TabControl.FromHandle(_HwndButton), TabControl)
            AddHandler tabs.Paint, AddressOf Button_Paint
            AddHandler tabs.DrawItem, AddressOf OnDrawItem

            Dim pe As New PaintEventArgs(tabs.CreateGraphics(), tabs.ClientRectangle)
            ' OnPaint is protected, so it is invoked by reflection with a Graphics from
            ' CreateGraphics to paint the new skin at once; that Graphics is disposed right after.
            CType(tabs.GetType().GetMethod("OnPaint", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic), System.Reflection.MethodInfo).Invoke(tabs, New Object() {pe})
            pe.Graphics.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' The skin is drawn across the whole client area and again into the item bounds, both with
    ''' state index Min(Count, 1).
    ''' </summary>
    Private Sub OnDrawItem(sender As Object, e As DrawItemEventArgs)
        Dim tabs As TabControl = DirectCast(sender, TabControl)
        Using g As Graphics = tabs.CreateGraphics()
            DrawUtil.DrawImage(g, _skin.Image, _skin.Count, Math.Min(_skin.Count, 1), _skin.stretchMargins, tabs.ClientRectangle)
        End Using
        DrawUtil.DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 1), _skin.stretchMargins, e.Bounds)

    End Sub
    Private Sub Button_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim tabs As TabControl = DirectCast(sender, TabControl)
        ' DisplayRectangle is the page area inside the tab strip, so this skin covers the pages,
        ' not the headers.
        Dim r As Rectangle = tabs.DisplayRectangle

        If tabs.Parent IsNot Nothing Then
            e.Graphics.Clear(tabs.Parent.BackColor)
        End If
        DrawUtil.DrawImage(e.Graphics, _skin.Image, _skin.Count, Math.Min(_skin.Count, 1), _skin.stretchMargins, r)
    End Sub
    ' Visual Basic 添加此代码，是为了正确实现可处置模式。
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.ReleaseHandle()
                For Each page As CTabPage In _OTabPage.Values
                    page.Dispose()
                Next
                ' Handlers are removed only if the control still exists for the stored handle.
                Dim tabs As TabControl = TryCast(Control.FromHandle(_HwndButton), TabControl)
                If tabs IsNot Nothing Then
                    RemoveHandler tabs.Paint, AddressOf Button_Paint
                    RemoveHandler tabs.DrawItem, AddressOf OnDrawItem
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Callback for EnumChildWindows. The pointer is the GCHandle made in GetChildWindows, and
    ''' returning True continues the enumeration.
    ''' </summary>
    Private Function EnumWindow(ByVal handle As IntPtr, ByVal pointer As IntPtr) As Boolean
        Dim gch As GCHandle = GCHandle.FromIntPtr(pointer)

        Dim list As List(Of IntPtr) = DirectCast(gch.Target, List(Of IntPtr))

        If list Is Nothing Then
            Return False
        Else
            list.Add(handle)

            Return True
        End If
    End Function
    Private Delegate Function EnumWindowProc(ByVal hWnd As IntPtr, ByVal parameter As IntPtr) As Boolean

    Private Function GetChildWindows(ByVal parent As IntPtr) As List(Of IntPtr)
        Dim result As New List(Of IntPtr)()
        ' The GCHandle lets native code pass the list back through its lParam; Finally frees it in
        ' every case.
        Dim listHandle As GCHandle = GCHandle.Alloc(result)
        Try
            Dim childProc As New EnumWindowProc(AddressOf EnumWindow)
            ' Errors are swallowed, so the caller gets whatever handles were collected, possibly
            ' none.
            EnumChildWindows(parent, childProc, GCHandle.ToIntPtr(listHandle))
        Catch ex As Exception

        Finally
            If listHandle.IsAllocated Then
                listHandle.Free()
            End If
        End Try
        Return result
    End Function

#Region " IDisposable Support "
    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放在上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
