Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Drawing helpers for skin image strips, and the user32 and gdi32 declarations the wrappers use.
''' A strip is a horizontal row of Count equal frames; frame numbers are 1-based.
''' </summary>
Public Module DrawUtil

#Region "Drawing"
    ''' <summary>
    ''' Draws frame index of the strip into rect. The margins of the frame are kept at their size
    ''' as corners and edges, and only the middle is stretched. A Nothing image, or an index
    ''' outside 1 to count, draws nothing.
    ''' </summary>
    Public Sub DrawImage(ByVal g As Graphics, ByVal img As Image, ByVal count As Integer, ByVal index As Integer, ByVal margins As Padding, ByVal rect As Rectangle)
        ' Because index must lie in 1 to count, count is at least 1 whenever the division below
        ' runs, so a count of 0 returns here instead of dividing by zero.
        If img Is Nothing OrElse index < 1 OrElse index > count OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then
            Return
        End If

        ' Integer division: a 403-pixel strip with count 4 gives 100-pixel frames and its last 3
        ' columns are never drawn; index 3 then takes source x from 200 to 300 at full height.
        Dim frameWidth As Integer = img.Width \ count
        Dim frame As New Rectangle((index - 1) * frameWidth, 0, frameWidth, img.Height)
        ' Source edges come from the frame and destination edges from rect with the same pixel
        ' margins, so corners keep their size unless SliceEdges shrinks the margins on one side.
        Dim srcX() As Integer = SliceEdges(frame.Left, frame.Width, margins.Left, margins.Right)
        Dim srcY() As Integer = SliceEdges(frame.Top, frame.Height, margins.Top, margins.Bottom)
        Dim dstX() As Integer = SliceEdges(rect.Left, rect.Width, margins.Left, margins.Right)
        Dim dstY() As Integer = SliceEdges(rect.Top, rect.Height, margins.Top, margins.Bottom)

        ' Save and Restore give the caller's Graphics back unchanged; nearest-neighbour keeps hard
        ' pixel edges when the middle is stretched, and the half pixel offset keeps edge rows from
        ' being cut in half.
        Dim state As GraphicsState = g.Save()
        g.InterpolationMode = InterpolationMode.NearestNeighbor
        g.PixelOffsetMode = PixelOffsetMode.Half
        ' Rows and columns 0, 1 and 2 are the near margin, the middle and the far margin, nine
        ' pieces in all; piece k on an axis runs from edge k to edge k+1.
        For row As Integer = 0 To 2
            For col As Integer = 0 To 2
                Dim src As Rectangle = Rectangle.FromLTRB(srcX(col), srcY(row), srcX(col + 1), srcY(row + 1))
                Dim dst As Rectangle = Rectangle.FromLTRB(dstX(col), dstY(row), dstX(col + 1), dstY(row + 1))
                ' A piece with no width or height on either side is skipped, such as a zero margin
                ' or a middle squeezed to nothing; Clone below needs img to be a Bitmap.
                If src.Width > 0 AndAlso src.Height > 0 AndAlso dst.Width > 0 AndAlso dst.Height > 0 Then
                    ' Each piece is cut out and drawn whole, which scales it exactly on every GDI+.
                    Using piece As Bitmap = CType(img, Bitmap).Clone(src, Imaging.PixelFormat.Format32bppArgb)
                        g.DrawImage(piece, dst)
                    End Using
                End If
            Next
        Next
        g.Restore(state)
    End Sub

    ''' <summary>
    ''' The four edges of a nine-slice axis: start, end of the near margin, start of the far
    ''' margin, end. Margins wider than the length together are shrunk in proportion.
    ''' </summary>
    Private Function SliceEdges(ByVal start As Integer, ByVal length As Integer, ByVal near As Integer, ByVal far As Integer) As Integer()
        ' Example: margins 8 and 4 on length 20 give edges start, +8, +16, +20; on length 6 near
        ' becomes 8*6\12 = 4 and far 2, leaving the middle empty.
        If near + far > length Then
            near = near * length \ (near + far)
            far = length - near
        End If
        Return New Integer() {start, start + near, start + length - far, start + length}
    End Function

    ''' <summary>
    ''' Draws text in rect, placed by align, with the flags and hotkey handling of sf.
    ''' </summary>
    Public Sub DrawText(ByVal g As Graphics, ByVal rect As Rectangle, ByVal text As String, ByVal font As Font, ByVal color As Color, ByVal sf As StringFormat, ByVal align As ContentAlignment)
        ' The copy takes the alignments, so the caller's StringFormat stays as it was and remains
        ' the caller's to dispose.
        Dim format As New StringFormat(sf)
        ' The left, centre and right columns of ContentAlignment give Near, Center and Far, and
        ' the row choice below works the same way; any value not listed falls to Far.
        Select Case align
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                format.Alignment = StringAlignment.Near
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                format.Alignment = StringAlignment.Center
            Case Else
                format.Alignment = StringAlignment.Far
        End Select
        Select Case align
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                format.LineAlignment = StringAlignment.Near
            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                format.LineAlignment = StringAlignment.Center
            Case Else
                format.LineAlignment = StringAlignment.Far
        End Select
        Using brush As New SolidBrush(color)
            g.DrawString(text, font, brush, rect, format)
        End Using
        format.Dispose()
    End Sub

    ''' <summary>
    ''' A new bitmap holding frame index of the strip at its own size.
    ''' </summary>
    Public Function GetImageByIndex(ByVal img As Image, ByVal count As Integer, ByVal index As Integer) As Image
        ' Frame width is img.Width \ count, so a count of 0 throws here; an index outside 1 to
        ' count gives a blank bitmap, which the caller owns.
        Dim frame As New Bitmap(img.Width \ count, img.Height)
        Using g As Graphics = Graphics.FromImage(frame)
            ' Empty margins leave only the middle piece, drawn at 1:1 since the target is the
            ' frame's own size.
            DrawImage(g, img, count, index, Padding.Empty, New Rectangle(0, 0, frame.Width, frame.Height))
        End Using
        Return frame
    End Function

    ''' <summary>
    ''' Every descendant control's handle, depth first, each control before its own children.
    ''' </summary>
    Public Function GetChildWindows(ByVal hwnd As IntPtr) As List(Of IntPtr)
        ' Only windows with a Windows Forms Control behind them are walked, so a native handle
        ' gives an empty list, and hwnd itself is not included. A form holding a panel with a
        ' button, then a label, yields panel, button, label.
        Dim result As New List(Of IntPtr)
        Dim parent As Control = Control.FromHandle(hwnd)
        If parent IsNot Nothing Then
            For Each child As Control In parent.Controls
                result.Add(child.Handle)
                result.AddRange(GetChildWindows(child.Handle))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' True when the primary mouse button is the right one.
    ''' </summary>
    Public Function mouseButtonsSwitched() As Boolean
        Return SystemInformation.MouseButtonsSwapped
    End Function
#End Region

#Region "Types"
    ''' <summary>
    ''' With GWL_STYLE, GetWindowLong returns the style bits; a scroll bar is shown when that value
    ''' And WS_HSCROLL or WS_VSCROLL is nonzero.
    ''' </summary>
    Public Const GWL_STYLE As Integer = -16
    Public Const WS_HSCROLL As Integer = &H100000
    Public Const WS_VSCROLL As Integer = &H200000

    ''' <summary>
    ''' Same field order as the Win32 RECT; right and bottom lie past the last pixel, so width is
    ''' right - left, as the wrappers compute it. The constructor takes edges, not a size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer

        Public Sub New(ByVal l As Integer, ByVal t As Integer, ByVal r As Integer, ByVal b As Integer)
            left = l
            top = t
            right = r
            bottom = b
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WINDOWPOS
        Public hwnd As IntPtr
        Public hwndInsertAfter As IntPtr
        Public x As Integer
        Public y As Integer
        Public cx As Integer
        Public cy As Integer
        Public flags As Integer
    End Structure

    ''' <summary>
    ''' For WM_NCCALCSIZE with wParam true, rect0 arrives as the proposed window rectangle and on
    ''' return holds the client rectangle; lppos points to a WINDOWPOS.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure NCCALCSIZE_PARAMS
        Public rect0 As RECT
        Public rect1 As RECT
        Public rect2 As RECT
        Public lppos As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Class TRACKMOUSEEVENT
        ''' <summary>
        ''' A class, so passing it ByVal to TrackMouseEvent2 sends a pointer; its size is filled in
        ''' for the caller, 16 bytes in a 32-bit process and 24 in a 64-bit one.
        ''' </summary>
        Public cbSize As Integer = Marshal.SizeOf(GetType(TRACKMOUSEEVENT))
        Public dwFlags As Integer
        Public hwndTrack As IntPtr
        Public dwHoverTime As Integer
    End Class

    ''' <summary>
    ''' A structure's fields cannot have initialisers, so the caller sets cbSize to Marshal.SizeOf
    ''' before GetScrollBarInfo. rgstate holds six states: bar, near arrow, near page area, thumb,
    ''' far page area, far arrow.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SCROLLBARINFO
        Public cbSize As Integer
        Public rcScrollBar As RECT
        Public dxyLineButton As Integer
        Public xyThumbTop As Integer
        Public xyThumbBottom As Integer
        Public reserved As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> _
        Public rgstate() As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SCROLLINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public nMin As Integer
        Public nMax As Integer
        Public nPage As Integer
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

    ''' <summary>
    ''' Win32 hit-test codes as a WM_NCHITTEST result: client area, caption, minimise, maximise and
    ''' close button.
    ''' </summary>
    Public Enum HIT_CONSTANTS
        HTCLIENT = 1
        HTCAPTION = 2
        HTMINBUTTON = 8
        HTMAXBUTTON = 9
        HTCLOSE = 20
    End Enum

    Public Enum TernaryRasterOperations As Integer
        SRCCOPY = &HCC0020
    End Enum

    Public Enum SYSTEM_METRIC
        SM_CXVSCROLL = 2
        SM_CYHSCROLL = 3
        SM_CYVSCROLL = 20
        SM_CXHSCROLL = 21
    End Enum
#End Region

#Region "user32"
    ''' <summary>
    ''' Screen coordinates; a zero return means failure, which the wrappers test before painting.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Function ClientToScreen(ByVal hWnd As IntPtr, ByRef lpPoint As Point) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function OffsetRect(ByRef lprc As RECT, ByVal dx As Integer, ByVal dy As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The DC covers the client area with its origin at the client's top-left, and each one must go
    ''' back through ReleaseDC on the same window.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function GetDCEx(ByVal hWnd As IntPtr, ByVal hrgnClip As IntPtr, ByVal flags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Function RedrawWindow(ByVal hWnd As IntPtr, ByVal lprcUpdate As IntPtr, ByVal hrgnUpdate As IntPtr, ByVal flags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function UpdateWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function DefWindowProc(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function PeekMessage(ByRef lpMsg As Message, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function SetTimer(ByVal hWnd As IntPtr, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Function KillTimer(ByVal hWnd As IntPtr, ByVal uIDEvent As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The high bit marks a pressed key, so the Short is negative while it is down; it follows the
    ''' thread's message queue, not the key at this instant.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Function GetKeyState(ByVal nVirtKey As Integer) As Short
    End Function

    <DllImport("user32.dll")> _
    Public Function GetSystemMetrics(ByVal nIndex As SYSTEM_METRIC) As Integer
    End Function

    ''' <summary>
    ''' VB names ignore case, so a function named TrackMouseEvent would clash with the
    ''' TRACKMOUSEEVENT class; EntryPoint keeps the Win32 name.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="TrackMouseEvent")> _
    Public Function TrackMouseEvent2(ByVal lpEventTrack As TRACKMOUSEEVENT) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function IsZoomed(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Public Function IsWindowEnabled(ByVal hWnd As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' nMaxCount counts the closing null, so a builder of capacity 256 holds at most 255 characters
    ''' and longer text is cut off.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Function GetScrollBarInfo(ByVal hWnd As IntPtr, ByVal idObject As Integer, ByRef psbi As SCROLLBARINFO) As Integer
    End Function
#End Region

#Region "gdi32"
    <DllImport("gdi32.dll")> _
    Public Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Public Function CreateCompatibleBitmap(ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Returns the object selected before; selecting it back frees the new one for deletion, since
    ''' DeleteObject fails on an object still selected into a DC.
    ''' </summary>
    <DllImport("gdi32.dll")> _
    Public Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As TernaryRasterOperations) As Boolean
    End Function

    <DllImport("gdi32.dll")> _
    Public Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")> _
    Public Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function
#End Region

End Module
