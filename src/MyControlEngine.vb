' Skins Windows Forms windows and their child controls from an XML skin description, and paints a
' custom window frame by handling non-client window messages. The SkinFile setter deserializes a
' CMySkin, and LoadSkinImage copies its parts into the engine's properties. SkinForm or
' SkinMdiForm then wraps a form in CForm, walks its control tree and wraps each recognised control
' in a per-type object keyed by its window handle. ControlAdded handlers extend that registration
' to controls added later, and MDI children are wrapped when they are first activated. The WndProc
' path sets the client rectangle to the whole window, paints caption, borders and buttons through
' a memory bitmap, and hit-tests, hovers and presses the buttons using rectangles that painting
' stores.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.IO

''' <summary>
''' Inherits NativeWindow, so WndProc below receives the messages of whatever window handle is
''' assigned to this instance; the frame-drawing methods measure and draw on the window held in
''' _HwndParent.
''' </summary>
Public Class MyControlEngine
    Inherits NativeWindow

    ''' <summary>
    ''' The window whose frame the non-client code measures, draws into and sends commands to; the
    ''' public skin methods take a parameter with the same name, which shadows this field inside
    ''' them.
    ''' </summary>
    Private _HwndParent As IntPtr

    ''' <summary>
    ''' Form wrappers keyed by window handle; SkinForm and SkinMdiForm both register here, and the
    ''' ContainsKey check on it keeps one form from being wrapped twice.
    ''' </summary>
    Private _OForm As Dictionary(Of IntPtr, CForm)
    ''' <summary>
    ''' MDI child wrappers, filled by MdiChildActived on a child's first activation and kept apart
    ''' from top-level forms; ApplySkin walks both dictionaries.
    ''' </summary>
    Private _OFormMdi As Dictionary(Of IntPtr, CForm)
    ''' <summary>
    ''' Each per-type dictionary maps a control's window handle to its wrapper. They are created
    ''' lazily by Add, DoControlAdded or OnControlAdded, and Dictionary.Add throws ArgumentException
    ''' for a handle already present.
    ''' </summary>
    Private _OButton As Dictionary(Of IntPtr, CButton)
    Private _OCheckBox As Dictionary(Of IntPtr, CCheckBox)
    Private _ORadioButton As Dictionary(Of IntPtr, CRadioButton)
    Private _OTabControl As Dictionary(Of IntPtr, CTabControl)
    Private _OTabPage As Dictionary(Of IntPtr, CTabPage)
    Private _OComboBox As Dictionary(Of IntPtr, CComboBox)
    Private _OToolStripComboBoxControl As Dictionary(Of IntPtr, CToolStripComboBoxControl)
    Private _ODateTimePicker As Dictionary(Of IntPtr, CDateTimePicker)
    Private _OProgressBar As Dictionary(Of IntPtr, CProgressBar)
    Private _OListView As Dictionary(Of IntPtr, CListView)
    Private _ONumericUpDown As Dictionary(Of IntPtr, CNumericUpDown)
    Private _OTreeView As Dictionary(Of IntPtr, CTreeView)
    Private _OMenuStrip As Dictionary(Of IntPtr, CMenuStrip)
    Private _ODataGridView As Dictionary(Of IntPtr, CDataGridView)
    Private _OCheckedListBox As Dictionary(Of IntPtr, CCheckedListBox)
    Private _OToolStrip As Dictionary(Of IntPtr, CToolStrip)
    ''' <summary>
    ''' Shared by HScrollBar and VScrollBar instances; the orientation is passed to each CScrollBar
    ''' rather than kept in separate dictionaries.
    ''' </summary>
    Private _OScrollBar As Dictionary(Of IntPtr, CScrollBar)
    ''' <summary>
    ''' Panel, GroupBox and Label wrappers receive only StyleColor, and it is the only part
    ''' ApplySkin later pushes to wrappers that are already registered.
    ''' </summary>
    Private _OPanel As Dictionary(Of IntPtr, CPanel)
    Private _OGroupBox As Dictionary(Of IntPtr, CGroupBox)
    Private _OLabel As Dictionary(Of IntPtr, CLabel)

    ''' <summary>
    ''' Skin parts handed to wrappers at registration. Reassigning one of these later reaches an
    ''' existing wrapper only where code passes it again, as ApplySkin does for forms and for the
    ''' three StyleColor users.
    ''' </summary>
    Private _ButtonImage As CButtonImage
    Private _CheckBoxImage As CCheckBoxImage
    Private _RadioButtonImage As CRadioButtonImage
    Private _TabControlImage As CTabControlImage
    Private _TabPageImage As CTabPageImage
    Private _ComboBoxImage As CComboBoxImage
    Private _ComboBoxArrowImage As CComboBoxArrowImage
    Private _DateTimePickerImage As CDateTimePickerImage
    Private _DateTimePickerArrowImage As CDateTimePickerArrowImage
    Private _ProgressBarImage As CProgressBarImage
    Private _ProgressBarChunkImage As CProgressBarChunkImage
    Private _ListViewImage As CListViewImage
    Private _ScrollTrackImage As CScrollTrackImage
    Private _ScrollThumbImage As CScrollThumbImage
    Private _ScrollArrowImage As CScrollArrowImage
    Private _StyleColor As CStyleColor
    ''' <summary>
    ''' The numeric spin images are not set by LoadSkinImage; they come only through their own
    ''' properties, and Add picks a different CNumericUpDown constructor when they are missing.
    ''' </summary>
    Private _NumericSpinDownImage As CNumericSpinDownImage
    Private _NumericSpinUpImage As CNumericSpinUpImage
    ''' <summary>
    ''' Set by the AddControl overloads to the most recent wrapper built there; each call replaces
    ''' the previous one.
    ''' </summary>
    Private objButton As CButton
    Private objCheckBox As CCheckBox
    Private objRadioButton As CRadioButton
    Private objTabControl As CTabControl
    Private objTabPage As CTabPage
    Private objComboBox As CComboBox
    Private objDateTimePicker As CDateTimePicker
    Private objProgressBar As CProgressBar
    Private objListView As CListView
    Private objNumericUpDown As CNumericUpDown
    Private objTreeView As CTreeView
    Private objMenuStrip As CMenuStrip
    Private objDataGridView As CDataGridView
    Private objCheckedListBox As CCheckedListBox
    Private objToolStrip As CToolStrip
    Private objScrollBar As CScrollBar
    ''' <summary>
    ''' Delegates bound in the constructor; SkinControl, SkinMdiForm and MdiChildActived call Add,
    ''' SkinControl and DoControlAdded through them.
    ''' </summary>
    Private MySkinControl As DelegateSkinControl
    Private MyAdd As DelegateAdd
    Private MyDoControlAdded As DelegateDoControlAdded
    ''' <summary>
    ''' The deserialized skin, Nothing until SkinFile is set to an existing file; LoadSkinImage does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private clsMySkin As CMySkin
    Private strSkinFile As String

    Private _FrameCaption As CFrameCaption
    Private _FrameLeft As CFrameLeft
    Private _FrameRight As CFrameRight
    Private _FrameBottom As CFrameBottom
    Private _CloseButton As CCloseButton
    Private _MinButton As CMinButton
    Private _MaxButton As CMaxButton
    Private _RestoreButton As CRestoreButton

    ''' <summary>
    ''' Caption button and icon rectangles in window coordinates, with the origin at the window's
    ''' top-left. OnNonClientAreaPaint, DrawIcon and DrawTitle write them; hit testing, hover
    ''' drawing and DepressButton read them, so they reflect the layout of the last paint. A
    ''' zero-size rectangle contains no point, which hides a button from every hit test.
    ''' </summary>
    Private _recMax As System.Drawing.Rectangle
    Private _recMin As System.Drawing.Rectangle
    Private _recClose As System.Drawing.Rectangle
    Private _recIcon As System.Drawing.Rectangle

    ''' <summary>
    ''' Counts WM_TIMER ticks while a caption button is hovered; stopTimer kills the timer only when
    ''' this count is above zero, and then resets it.
    ''' </summary>
    Private _buttonTimer As Integer
    ''' <summary>
    ''' _eLastWindowHit holds the default hit code from the last WM_NCHITTEST. _eLastButtonHit holds
    ''' the caption button under the cursor, or HTCLIENT, from the last hit test, and WM_NCLBUTTONUP
    ''' acts on it without testing again.
    ''' </summary>
    Private _eLastWindowHit As DrawUtil.HIT_CONSTANTS
    Private _eLastButtonHit As DrawUtil.HIT_CONSTANTS

    ''' <summary>
    ''' Result written into messages that this class consumes without default handling.
    ''' </summary>
    Private msg_success As IntPtr
    ''' <summary>
    ''' Mouse-tracking request built once by HookMouseEvent; trakingMouse gates
    ''' OnNonClientMouseLeave.
    ''' </summary>
    Private trackMouseEventInfo As DrawUtil.TRACKMOUSEEVENT
    Private trakingMouse As Boolean

    ''' <summary>
    ''' Only binds the three delegates; the dictionaries and skin parts are each created on first
    ''' use.
    ''' </summary>
    Public Sub New()
        MyAdd = AddressOf Add
        MySkinControl = AddressOf SkinControl
        MyDoControlAdded = AddressOf DoControlAdded
    End Sub

    ''' <summary>
    ''' Reapplies the currently loaded skin to everything already registered. Each form is first
    ''' redrawn with blnUseDefaultWndProc True, then given the new frame parts and back color, then
    ''' redrawn with the flag False, so the last repaint runs with the new parts. The
    ''' Control.FromHandle checks skip handles whose form no longer exists.
    ''' </summary>
    Public Sub ApplySkin()
        Me.LoadSkinImage()

        ' An empty dictionary lets the loop below run zero times when no form has been skinned
        ' yet.
        If Me._OForm Is Nothing Then Me._OForm = New Dictionary(Of IntPtr, CForm)

        Dim pair As KeyValuePair(Of IntPtr, CForm)
        Dim ctrl As Control
        For Each pair In Me._OForm

            ctrl = Control.FromHandle(pair.Key)
            If Not ctrl Is Nothing Then
                If TypeOf ctrl Is Form Then
                    pair.Value.blnUseDefaultWndProc = True
                    pair.Value.InvalidWindow(pair.Value.Handle)

                    Dim frmSkin As Form = Control.FromHandle(pair.Key)
                    frmSkin.Refresh()

                    With pair.Value
                        .CloseButton = Me.CloseButton
                        .FrameBottom = Me.FrameBottom
                        .FrameCaption = Me.FrameCaption
                        .FrameLeft = Me.FrameLeft
                        .FrameRight = Me.FrameRight
                        .MaxButton = Me.MaxButton
                        .MinButton = Me.MinButton
                        .RestoreButton = Me.RestoreButton
                        .StyleColor = Me.StyleColor
                    End With
                    ' StyleColor must be set before ApplySkin runs, since its WindowBKColor
                    ' becomes the form's back color.
                    frmSkin.BackColor = StyleColor.WindowBKColor
                    frmSkin.Refresh()

                    pair.Value.blnUseDefaultWndProc = False
                    pair.Value.InvalidWindow(pair.Value.Handle)
                    Dim frmSkinned As Form = Control.FromHandle(pair.Key)
                    frmSkinned.Refresh()
                End If
            End If
        Next

        ' MDI children registered by MdiChildActived go through the same three-step refresh.
        If Me._OFormMdi Is Nothing Then Me._OFormMdi = New Dictionary(Of IntPtr, CForm)

        Dim pair2 As KeyValuePair(Of IntPtr, CForm)
        Dim ctrl2 As Control
        For Each pair2 In Me._OFormMdi

            ctrl2 = Control.FromHandle(pair2.Key)
            If Not ctrl2 Is Nothing Then
                If TypeOf ctrl2 Is Form Then
                    pair2.Value.blnUseDefaultWndProc = True
                    pair2.Value.InvalidWindow(pair2.Value.Handle)

                    Dim frmSkin As Form = Control.FromHandle(pair2.Key)
                    frmSkin.Refresh()

                    With pair2.Value
                        .CloseButton = Me.CloseButton
                        .FrameBottom = Me.FrameBottom
                        .FrameCaption = Me.FrameCaption
                        .FrameLeft = Me.FrameLeft
                        .FrameRight = Me.FrameRight
                        .MaxButton = Me.MaxButton
                        .MinButton = Me.MinButton
                        .RestoreButton = Me.RestoreButton
                        .StyleColor = Me.StyleColor
                    End With
                    frmSkin.BackColor = StyleColor.WindowBKColor
                    frmSkin.Refresh()

                    pair2.Value.blnUseDefaultWndProc = False
                    pair2.Value.InvalidWindow(pair2.Value.Handle)
                    Dim frmSkinned As Form = Control.FromHandle(pair2.Key)
                    frmSkinned.Refresh()
                End If
            End If
        Next

        ' Only labels, group boxes and panels are updated here; the other control wrappers keep
        ' the parts they received when they were registered.
        If Me._OLabel Is Nothing Then Me._OLabel = New Dictionary(Of IntPtr, CLabel)
        If Me._OGroupBox Is Nothing Then Me._OGroupBox = New Dictionary(Of IntPtr, CGroupBox)
        If Me._OPanel Is Nothing Then Me._OPanel = New Dictionary(Of IntPtr, CPanel)

        Dim pair3 As KeyValuePair(Of IntPtr, CLabel)
        Dim pair4 As KeyValuePair(Of IntPtr, CGroupBox)
        Dim pair5 As KeyValuePair(Of IntPtr, CPanel)
        For Each pair3 In Me._OLabel
            pair3.Value.StyleColor = Me.StyleColor
        Next
        For Each pair4 In Me._OGroupBox
            pair4.Value.StyleColor = Me.StyleColor
        Next
        For Each pair5 In Me._OPanel
            pair5.Value.StyleColor = Me.StyleColor
        Next
    End Sub

    ''' <summary>
    ''' Owner-draw handler for a classic MenuItem that paints a frame of the button image strip
    ''' behind the text. Math.Min clamps the wanted frame to the strip's Count: with Count 3, the
    ''' disabled frame 4 becomes frame 3.
    ''' </summary>
    Private Sub OnDrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        Dim mi As MenuItem = DirectCast(sender, MenuItem)
        Dim fmt As New StringFormat()
        With fmt
            .HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        End With

        ' Frame 1 is always painted first, so the state cases below paint over it.
        DrawUtil.DrawImage(e.Graphics, ButtonImage.Image, ButtonImage.Count, Math.Min(ButtonImage.Count, 1), ButtonImage.stretchMargins, e.Bounds)

        ' Disabled items get frame 4 and grey text, and return before the state check.
        If mi.Enabled = False Then
            DrawUtil.DrawImage(e.Graphics, ButtonImage.Image, ButtonImage.Count, Math.Min(ButtonImage.Count, 4), ButtonImage.stretchMargins, e.Bounds)
            DrawUtil.DrawText(e.Graphics, e.Bounds, mi.Text, SystemFonts.MenuFont, SystemColors.GrayText, fmt, ContentAlignment.MiddleLeft)
            Return
        End If

        ' e.State is a flag set matched here as whole values, so a combined state such as Selected
        ' Or Focus matches no case and keeps the frame-1 background painted above.
        Select Case e.State
            Case DrawItemState.Focus, DrawItemState.HotLight
                DrawUtil.DrawImage(e.Graphics, ButtonImage.Image, ButtonImage.Count, Math.Min(ButtonImage.Count, 2), ButtonImage.stretchMargins, e.Bounds)
            Case DrawItemState.None, DrawItemState.Inactive, DrawItemState.Checked, DrawItemState.Default
                DrawUtil.DrawImage(e.Graphics, ButtonImage.Image, ButtonImage.Count, Math.Min(ButtonImage.Count, 1), ButtonImage.stretchMargins, e.Bounds)
        End Select

        ' HotkeyPrefix.Show in fmt renders an ampersand in the text as an underline under the next
        ' character.
        DrawUtil.DrawText(e.Graphics, e.Bounds, mi.Text, SystemFonts.MenuFont, SystemColors.MenuText, fmt, ContentAlignment.MiddleLeft)
    End Sub

    ''' <summary>
    ''' Skins a top-level form once; a handle already in _OForm is ignored. The skin parts are
    ''' reloaded, a CForm wrapper receives the frame parts and runs SkinWindow, and only after the
    ''' wrapper is registered does SkinControl scan the child controls and hook their ControlAdded
    ''' events. blnIsDialog goes to the CForm constructor unchanged.
    ''' </summary>
    Public Sub SkinForm(ByVal _HwndParent As IntPtr, Optional ByVal blnIsDialog As Boolean = False)
        If Me._OForm Is Nothing Then Me._OForm = New Dictionary(Of IntPtr, CForm)

        If Not Me._OForm.ContainsKey(_HwndParent) Then

            Me.LoadSkinImage()
            Dim OCForm As New CForm(_HwndParent, blnIsDialog)
            With OCForm
                .CloseButton = Me.CloseButton
                .FrameBottom = Me.FrameBottom
                .FrameCaption = Me.FrameCaption
                .FrameLeft = Me.FrameLeft
                .FrameRight = Me.FrameRight
                .MaxButton = Me.MaxButton
                .MinButton = Me.MinButton
                .RestoreButton = Me.RestoreButton
                .StyleColor = Me.StyleColor
            End With
            OCForm.SkinWindow()
            Me._OForm.Add(_HwndParent, OCForm)
            Me.SkinControl(_HwndParent)
        End If

    End Sub

    ''' <summary>
    ''' Works like SkinForm without the dialog flag, and also subscribes to MdiChildActivate so MDI
    ''' children are wrapped lazily. The parent is stored in _OForm, so SkinForm and SkinMdiForm
    ''' called on the same handle skip each other.
    ''' </summary>
    Public Sub SkinMdiForm(ByVal _HwndParent As IntPtr)
        If Me._OForm Is Nothing Then Me._OForm = New Dictionary(Of IntPtr, CForm)

        If Not Me._OForm.ContainsKey(_HwndParent) Then
            Me.LoadSkinImage()

            Dim OCForm As New CForm(_HwndParent, False)

            ' The implicit conversion to Form raises InvalidCastException for a handle that
            ' belongs to a non-Form control; a handle with no managed Control gives Nothing, and
            ' the event subscription below is skipped.
            Dim mdiParent As Form = Control.FromHandle(_HwndParent)
            With OCForm
                .CloseButton = Me.CloseButton
                .FrameBottom = Me.FrameBottom
                .FrameCaption = Me.FrameCaption
                .FrameLeft = Me.FrameLeft
                .FrameRight = Me.FrameRight
                .MaxButton = Me.MaxButton
                .MinButton = Me.MinButton
                .RestoreButton = Me.RestoreButton
                .StyleColor = Me.StyleColor
            End With
            OCForm.SkinWindow()
            Me._OForm.Add(_HwndParent, OCForm)
            MySkinControl(_HwndParent)

            If Not mdiParent Is Nothing Then
                ' No RemoveHandler precedes this, but the ContainsKey check above keeps this line
                ' from running twice for one handle.
                AddHandler mdiParent.MdiChildActivate, AddressOf MdiChildActived
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every child activation; the ContainsKey check limits wrapping to a child's first
    ''' activation. Unlike SkinForm it does not reload the skin, so the child receives the engine's
    ''' current parts.
    ''' </summary>
    Private Sub MdiChildActived(ByVal sender As Object, ByVal e As System.EventArgs)
        ' sender is the MDI parent this handler was attached to in SkinMdiForm.
        Dim mdiParent As Form = sender
        If Not mdiParent.ActiveMdiChild Is Nothing Then
            Dim childHandle = mdiParent.ActiveMdiChild.Handle
            If Me._OFormMdi Is Nothing Then Me._OFormMdi = New Dictionary(Of IntPtr, CForm)

            If Not Me._OFormMdi.ContainsKey(childHandle) Then

                Dim OCForm As New CForm(childHandle, False)

                With OCForm
                    .CloseButton = Me.CloseButton
                    .FrameBottom = Me.FrameBottom
                    .FrameCaption = Me.FrameCaption
                    .FrameLeft = Me.FrameLeft
                    .FrameRight = Me.FrameRight
                    .MinButton = Me.MinButton
                    .MaxButton = Me.MaxButton
                    .RestoreButton = Me.RestoreButton
                    .StyleColor = Me.StyleColor
                End With
                OCForm.SkinWindow()
                Me._OFormMdi.Add(childHandle, OCForm)
                Me.MySkinControl(childHandle)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers the children of each supported type in a fixed order, then hooks ControlAdded.
    ''' Each Add call walks the whole descendant tree again, so a form is scanned twenty times, once
    ''' per type.
    ''' </summary>
    Private Sub SkinControl(ByVal _HwndParent As IntPtr)
        MyAdd(MyControlEngine.ControlType.Button, _HwndParent)
        MyAdd(MyControlEngine.ControlType.CheckBox, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ComboBox, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ToolStripComboBoxControl, _HwndParent)
        MyAdd(MyControlEngine.ControlType.DateTimePicker, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ListView, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ProgressBar, _HwndParent)
        MyAdd(MyControlEngine.ControlType.RadioButton, _HwndParent)
        MyAdd(MyControlEngine.ControlType.TabControl, _HwndParent)
        MyAdd(MyControlEngine.ControlType.TabPage, _HwndParent)
        MyAdd(MyControlEngine.ControlType.NumericUpDown, _HwndParent)
        MyAdd(MyControlEngine.ControlType.TreeView, _HwndParent)
        MyAdd(MyControlEngine.ControlType.MenuStrip, _HwndParent)
        MyAdd(MyControlEngine.ControlType.DataGridView, _HwndParent)
        MyAdd(MyControlEngine.ControlType.CheckedListBox, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ToolStrip, _HwndParent)
        MyAdd(MyControlEngine.ControlType.ScrollBar, _HwndParent)
        MyAdd(MyControlEngine.ControlType.Panel, _HwndParent)
        MyAdd(MyControlEngine.ControlType.GroupBox, _HwndParent)
        MyAdd(MyControlEngine.ControlType.Label, _HwndParent)

        ' Hooking comes after all registrations because DoControlAdded subscribes only to controls
        ' already in the dictionaries.
        MyDoControlAdded(_HwndParent)
    End Sub

    ''' <summary>
    ''' Each member's lower-cased name is compared with the lower-cased runtime type name of a
    ''' control (Button becomes button), so the names must equal the WinForms class names. A renamed
    ''' member, or a subclass whose own type name differs, matches nothing.
    ''' </summary>
    Public Enum ControlType
        Button

        CheckBox

        RadioButton

        TabControl

        TabPage

        ComboBox

        ToolStripComboBoxControl

        DateTimePicker

        ProgressBar

        ListView

        NumericUpDown

        TreeView

        MenuStrip

        DataGridView

        CheckedListBox

        ToolStrip

        ScrollBar

        Panel

        GroupBox

        Label
    End Enum

    ''' <summary>
    ''' The getter returns the stored path. The setter stores the path before checking it, so an
    ''' invalid path is kept while the previously loaded skin stays in clsMySkin. A valid file is
    ''' deserialized as CMySkin and only StyleColor is copied at once; the image parts reach the
    ''' properties when LoadSkinImage runs.
    ''' </summary>
    Public Property SkinFile() As String
        Get
            Return Me.strSkinFile
        End Get
        Set(ByVal Value As String)
            Me.strSkinFile = Value
            If File.Exists(Me.strSkinFile) = False Then
                ' A missing file shows a message box and leaves every skin part unchanged.
                MsgBox("Skin File Invalid")
            Else
                Dim xs As XmlSerializer = New XmlSerializer(GetType(CMySkin))
                ' FileMode.Open throws if the file disappears between the Exists check and this
                ' line. A Deserialize error also propagates after the Finally has closed the
                ' stream, and clsMySkin then keeps its old value.
                Dim myFileStream As FileStream = New FileStream(Me.strSkinFile, FileMode.Open)
                Try
                    clsMySkin = CType(xs.Deserialize(myFileStream), CMySkin)
                Finally
                    myFileStream.Close()
                End Try

                Me.StyleColor = clsMySkin.StyleColor
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies every frame, caption button and control image from the loaded skin into the engine's
    ''' properties. With no skin loaded it returns, and the properties keep whatever was assigned
    ''' directly. NumericSpinDownImage and NumericSpinUpImage are not copied. SkinForm, SkinMdiForm
    ''' and ApplySkin call it first, so the parts are refreshed before any wrapper is built.
    ''' </summary>
    Public Sub LoadSkinImage()
        If Not Me.clsMySkin Is Nothing Then
            With Me
                .ButtonImage = clsMySkin.ButtonImage
                .CheckBoxImage = clsMySkin.CheckBoxImage
                .CloseButton = clsMySkin.CloseButton
                .RestoreButton = clsMySkin.RestoreButton
                .ComboBoxArrowImage = clsMySkin.ComboBoxArrowImage
                .ComboBoxImage = clsMySkin.ComboBoxImage
                .DateTimePickerArrowImage = clsMySkin.DateTimePickerArrowImage
                .DateTimePickerImage = clsMySkin.DateTimePickerImage
                .FrameBottom = clsMySkin.FrameBottom
                .FrameCaption = clsMySkin.FrameCaption
                .FrameLeft = clsMySkin.FrameLeft
                .FrameRight = clsMySkin.FrameRight
                .ListViewImage = clsMySkin.ListViewImage
                .MaxButton = clsMySkin.MaxButton
                .MinButton = clsMySkin.MinButton
                .ProgressBarChunkImage = clsMySkin.ProgressBarChunkImage
                .ProgressBarImage = clsMySkin.ProgressBarImage
                .RadioButtonImage = clsMySkin.RadioButtonImage
                .TabControlImage = clsMySkin.TabControlImage
                .TabPageImage = clsMySkin.TabPageImage
                .ScrollTrackImage = clsMySkin.ScrollTrackImage
                .ScrollThumbImage = clsMySkin.ScrollThumbImage
                .ScrollArrowImage = clsMySkin.ScrollArrowImage
                .StyleColor = clsMySkin.StyleColor
            End With
        End If
    End Sub

    ''' <summary>
    ''' Registers every descendant of _HwndParent whose runtime type name equals ControlType's name.
    ''' It builds a wrapper with the matching skin parts and refreshes the control so it repaints. A
    ''' handle already registered makes Dictionary.Add throw ArgumentException, which is not caught
    ''' here, so calling Add twice for the same type under the same parent stops at the first
    ''' duplicate.
    ''' </summary>
    Public Sub Add(ByVal ControlType As ControlType, ByVal _HwndParent As IntPtr)
        If Me._OButton Is Nothing Then Me._OButton = New Dictionary(Of IntPtr, CButton)
        If Me._OCheckBox Is Nothing Then Me._OCheckBox = New Dictionary(Of IntPtr, CCheckBox)
        If Me._ORadioButton Is Nothing Then Me._ORadioButton = New Dictionary(Of IntPtr, CRadioButton)
        If Me._OTabControl Is Nothing Then Me._OTabControl = New Dictionary(Of IntPtr, CTabControl)
        If Me._OTabPage Is Nothing Then Me._OTabPage = New Dictionary(Of IntPtr, CTabPage)
        If Me._OComboBox Is Nothing Then Me._OComboBox = New Dictionary(Of IntPtr, CComboBox)
        If Me._OToolStripComboBoxControl Is Nothing Then Me._OToolStripComboBoxControl = New Dictionary(Of IntPtr, CToolStripComboBoxControl)
        If Me._ODateTimePicker Is Nothing Then Me._ODateTimePicker = New Dictionary(Of IntPtr, CDateTimePicker)
        If Me._OProgressBar Is Nothing Then Me._OProgressBar = New Dictionary(Of IntPtr, CProgressBar)
        If Me._OListView Is Nothing Then Me._OListView = New Dictionary(Of IntPtr, CListView)
        If Me._ONumericUpDown Is Nothing Then Me._ONumericUpDown = New Dictionary(Of IntPtr, CNumericUpDown)
        If Me._OTreeView Is Nothing Then Me._OTreeView = New Dictionary(Of IntPtr, CTreeView)
        If Me._OMenuStrip Is Nothing Then Me._OMenuStrip = New Dictionary(Of IntPtr, CMenuStrip)
        If Me._ODataGridView Is Nothing Then Me._ODataGridView = New Dictionary(Of IntPtr, CDataGridView)
        If Me._OCheckedListBox Is Nothing Then Me._OCheckedListBox = New Dictionary(Of IntPtr, CCheckedListBox)
        If Me._OToolStrip Is Nothing Then Me._OToolStrip = New Dictionary(Of IntPtr, CToolStrip)
        If Me._OScrollBar Is Nothing Then Me._OScrollBar = New Dictionary(Of IntPtr, CScrollBar)
        If Me._OPanel Is Nothing Then Me._OPanel = New Dictionary(Of IntPtr, CPanel)
        If Me._OGroupBox Is Nothing Then Me._OGroupBox = New Dictionary(Of IntPtr, CGroupBox)
        If Me._OLabel Is Nothing Then Me._OLabel = New Dictionary(Of IntPtr, CLabel)

        Dim i As Integer
        ' GetChildWindows reads each child's Handle, which creates any window not made yet, so the
        ' list covers the whole managed control tree in depth-first order.
        Dim lstChildWindows As List(Of IntPtr) = Me.GetChildWindows(_HwndParent)

        ' With no children, or a walk that failed before gathering any, there is nothing to
        ' register.
        If lstChildWindows Is Nothing OrElse lstChildWindows.Count < 1 Then
            Return
        End If

        Dim Ctrl As Control
        Dim sCntrName As String

        ' The Select picks the requested type; inside each case the If keeps only controls of
        ' exactly that type.
        Select Case ControlType.ToString.ToLower
            Case "button"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' Buttons get two wrappers: one stored in _OButton, and a second one
                            ' built by AddControl, where only the newest is kept in objButton.
                            ' Check boxes and radio buttons follow the same pattern.
                            Me._OButton.Add(lstChildWindows(i), New CButton(lstChildWindows(i), Me.ButtonImage))

                            Me.AddControl(sCntrName, lstChildWindows(i), Me.ButtonImage)

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "checkbox"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OCheckBox.Add(lstChildWindows(i), New CCheckBox(lstChildWindows(i), Me.CheckBoxImage))

                            Me.AddControl(sCntrName, lstChildWindows(i), Me.CheckBoxImage)

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "radiobutton"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._ORadioButton.Add(lstChildWindows(i), New CRadioButton(lstChildWindows(i), Me.RadioButtonImage))

                            Me.AddControl(sCntrName, lstChildWindows(i), Me.RadioButtonImage)

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "tabcontrol"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' TabControl wrappers receive both the tab control image and the tab
                            ' page image; no AddControl call is made for this type.
                            Me._OTabControl.Add(lstChildWindows(i), New CTabControl(lstChildWindows(i), Me.TabControlImage, Me.TabPageImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "tabpage"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OTabPage.Add(lstChildWindows(i), New CTabPage(lstChildWindows(i), Me.TabControlImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "combobox"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OComboBox.Add(lstChildWindows(i), New CComboBox(lstChildWindows(i), Me.ComboBoxImage, Me.ComboBoxArrowImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "toolstripcomboboxcontrol"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OToolStripComboBoxControl.Add(lstChildWindows(i), New CToolStripComboBoxControl(lstChildWindows(i), Me.ComboBoxImage, Me.ComboBoxArrowImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "datetimepicker"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._ODateTimePicker.Add(lstChildWindows(i), New CDateTimePicker(lstChildWindows(i), Me.DateTimePickerImage, Me.DateTimePickerArrowImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "progressbar"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OProgressBar.Add(lstChildWindows(i), New CProgressBar(lstChildWindows(i), Me.ProgressBarImage, Me.ProgressBarChunkImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "listview"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' ListView wrappers receive ListViewImage together with CheckBoxImage;
                            ' TreeView and CheckedListBox below receive CheckBoxImage alone.
                            Me._OListView.Add(lstChildWindows(i), New CListView(lstChildWindows(i), Me.ListViewImage, Me.CheckBoxImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "numericupdown"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' The three-image constructor is used when both spin images and
                            ' ComboBoxImage exist; otherwise the two-image constructor gets
                            ' ComboBoxArrowImage and ComboBoxImage if both exist. With neither
                            ' set, the control is not registered but is still refreshed. And does
                            ' not short-circuit, so all three tests are evaluated.
                            If Not Me.NumericSpinDownImage Is Nothing And Not Me.NumericSpinUpImage Is Nothing And Not Me.ComboBoxImage Is Nothing Then
                                Me._ONumericUpDown.Add(lstChildWindows(i), New CNumericUpDown(lstChildWindows(i), Me.NumericSpinDownImage, Me.NumericSpinUpImage, Me.ComboBoxImage))
                            ElseIf Not Me.ComboBoxImage Is Nothing And Not Me.ComboBoxArrowImage Is Nothing Then
                                Me._ONumericUpDown.Add(lstChildWindows(i), New CNumericUpDown(lstChildWindows(i), Me.ComboBoxArrowImage, Me.ComboBoxImage))
                            End If

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "treeview"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OTreeView.Add(lstChildWindows(i), New CTreeView(lstChildWindows(i), Me.CheckBoxImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "menustrip"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OMenuStrip.Add(lstChildWindows(i), New CMenuStrip(lstChildWindows(i), Me.ButtonImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "datagridview"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._ODataGridView.Add(lstChildWindows(i), New CDataGridView(lstChildWindows(i), Me.ListViewImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "checkedlistbox"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OCheckedListBox.Add(lstChildWindows(i), New CCheckedListBox(lstChildWindows(i), Me.CheckBoxImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "toolstrip"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OToolStrip.Add(lstChildWindows(i), New CToolStrip(lstChildWindows(i), Me.ButtonImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "scrollbar"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' A type named exactly ScrollBar and VScrollBar are registered as
                            ' vertical, and HScrollBar as horizontal.
                            Me._OScrollBar.Add(lstChildWindows(i), New CScrollBar(lstChildWindows(i), Orientation.Vertical, Me.ScrollArrowImage, Me.ScrollThumbImage, Me.ScrollTrackImage))

                            Ctrl.Refresh()
                        ElseIf sCntrName = "vscrollbar" Then
                            Me._OScrollBar.Add(lstChildWindows(i), New CScrollBar(lstChildWindows(i), Orientation.Vertical, Me.ScrollArrowImage, Me.ScrollThumbImage, Me.ScrollTrackImage))

                            Ctrl.Refresh()
                        ElseIf sCntrName = "hscrollbar" Then
                            Me._OScrollBar.Add(lstChildWindows(i), New CScrollBar(lstChildWindows(i), Orientation.Horizontal, Me.ScrollArrowImage, Me.ScrollThumbImage, Me.ScrollTrackImage))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "panel"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            ' Panel, GroupBox and Label wrappers take StyleColor instead of an
                            ' image; ApplySkin later pushes a new StyleColor to exactly these
                            ' three kinds.
                            Me._OPanel.Add(lstChildWindows(i), New CPanel(lstChildWindows(i), Me.StyleColor))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "groupbox"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OGroupBox.Add(lstChildWindows(i), New CGroupBox(lstChildWindows(i), Me.StyleColor))

                            Ctrl.Refresh()
                        End If
                    End If
                Next

            Case "label"
                For i = 0 To lstChildWindows.Count - 1
                    Ctrl = Control.FromHandle(lstChildWindows(i))
                    If Not Ctrl Is Nothing Then
                        sCntrName = Ctrl.GetType.Name.ToLower

                        If sCntrName = ControlType.ToString.ToLower Then
                            Me._OLabel.Add(lstChildWindows(i), New CLabel(lstChildWindows(i), Me.StyleColor))

                            Ctrl.Refresh()
                        End If
                    End If
                Next


        End Select

    End Sub

    ''' <summary>
    ''' Builds another CButton for the handle and calls its Add with the same arguments. The name
    ''' guard makes calls with any other name do nothing, and the result is held only in objButton,
    ''' which each call replaces. The check box and radio button overloads work the same way.
    ''' </summary>
    Public Sub AddControl(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CButtonImage)
        Select Case name.ToLower
            Case "button"
                Me.objButton = New CButton(Hwnd, skin)
                Me.objButton.Add(name, Hwnd, skin)
        End Select
    End Sub

    Public Sub AddControl(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CCheckBoxImage)
        Select Case name.ToLower
            Case "checkbox"
                Me.objCheckBox = New CCheckBox(Hwnd, skin)
                Me.objCheckBox.Add(name, Hwnd, skin)
        End Select
    End Sub

    Public Sub AddControl(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CRadioButtonImage)
        Select Case name.ToLower
            Case "radiobutton"
                Me.objRadioButton = New CRadioButton(Hwnd, skin)
                Me.objRadioButton.Add(name, Hwnd, skin)
        End Select
    End Sub

    ''' <summary>
    ''' The constructor receives both images, while Add receives only the tab control image.
    ''' </summary>
    Public Sub AddControl(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CTabControlImage, ByVal skinTabPage As CTabPageImage)
        Select Case name.ToLower
            Case "tabcontrol"
                Me.objTabControl = New CTabControl(Hwnd, skin, skinTabPage)
                Me.objTabControl.Add(name, Hwnd, skin)
        End Select
    End Sub

    Public Sub AddControl(ByVal name As String, ByVal Hwnd As IntPtr, ByVal skin As CComboBoxImage, ByVal skinArrow As CComboBoxArrowImage)
        Select Case name.ToLower
            Case "combobox"
                Me.objComboBox = New CComboBox(Hwnd, skin, skinArrow)
                Me.objComboBox.Add(name, Hwnd, skin, skinArrow)
        End Select
    End Sub

    ''' <summary>
    ''' Callback in the EnumChildWindows shape: pointer is a GCHandle to the List being filled.
    ''' Returning True continues the enumeration; a GCHandle whose target is Nothing returns False,
    ''' which stops it.
    ''' </summary>
    Private Function EnumWindow(ByVal handle As IntPtr, ByVal pointer As IntPtr) As Boolean
        Dim gch As GCHandle = GCHandle.FromIntPtr(pointer)
        Dim list As List(Of IntPtr) = DirectCast(gch.Target, List(Of IntPtr))

        If list IsNot Nothing Then
            list.Add(handle)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Import of user32 EnumChildWindows with the callback delegate below; the third argument is
    ''' handed unchanged to each callback call.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="EnumChildWindows")>
    Private Shared Function EnumChildWindows(ByVal window As IntPtr, ByVal callback As EnumWindowProc, ByVal i As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Signature matching EnumWindow, so that method can serve as the EnumChildWindows callback.
    ''' </summary>
    Private Delegate Function EnumWindowProc(ByVal hWnd As IntPtr, ByVal parameter As IntPtr) As Boolean

    ''' <summary>
    ''' Returns the handles of all descendants of parent. The GCHandle to the list is freed in
    ''' Finally even when the walk throws. Exceptions are swallowed, so the caller receives whatever
    ''' was gathered before a failure.
    ''' </summary>
    Private Function GetChildWindows(ByVal parent As IntPtr) As List(Of IntPtr)
        Dim result As New List(Of IntPtr)
        Dim listHandle As GCHandle = GCHandle.Alloc(result)

        Try
            FunGetChildWindowHandle(parent, result)

        Catch ex As Exception

        Finally
            If listHandle.IsAllocated Then listHandle.Free()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Pre-order walk over Controls: each child's handle is added before its own children. A form
    ''' holding a Panel that contains a Button, followed by a Label, yields Panel, Button, Label. A
    ''' handle with no managed Control ends the walk at that level.
    ''' </summary>
    Private Sub FunGetChildWindowHandle(ByVal parent As IntPtr, ByRef lst As List(Of IntPtr))
        Dim frm As Control = Control.FromHandle(parent)

        If Not frm Is Nothing Then
            If frm.Controls.Count > 0 Then
                Dim i As Integer

                For i = 0 To frm.Controls.Count - 1
                    If Not lst Is Nothing Then
                        lst.Add(frm.Controls.Item(i).Handle)
                        Me.FunGetChildWindowHandle(frm.Controls.Item(i).Handle, lst)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegate types matching Add, SkinControl and DoControlAdded, used by the fields bound in the
    ''' constructor.
    ''' </summary>
    Private Delegate Sub DelegateAdd(ByVal ControlType As ControlType, ByVal _HwndParent As IntPtr)

    Private Delegate Sub DelegateSkinControl(ByVal _HwndParent As IntPtr)

    Private Delegate Sub DelegateDoControlAdded(ByVal HwndForm As IntPtr)

    ''' <summary>
    ''' Subscribes OnControlAdded on the form and on every registered control, once: each earlier
    ''' subscription is removed first, so calling this again for the same controls adds none.
    ''' </summary>
    Private Sub DoControlAdded(ByVal HwndForm As IntPtr)

        ' The form is hooked so controls added directly to it are seen, and the loops below hook
        ' each registered control so controls added inside it are seen as well. Only handles whose
        ' Control still exists are hooked, and containers of types not listed in ControlType are
        ' not hooked here.
        Dim frm As Form = Control.FromHandle(HwndForm)

        If frm IsNot Nothing Then
            RemoveHandler frm.ControlAdded, AddressOf OnControlAdded
            AddHandler frm.ControlAdded, AddressOf OnControlAdded
        End If

        If Me._OButton Is Nothing Then Me._OButton = New Dictionary(Of IntPtr, CButton)
        Dim pair As KeyValuePair(Of IntPtr, CButton)
        Dim ctrl As Control
        For Each pair In Me._OButton

            ctrl = Control.FromHandle(pair.Key)
            If Not ctrl Is Nothing Then
                RemoveHandler ctrl.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OCheckBox Is Nothing Then Me._OCheckBox = New Dictionary(Of IntPtr, CCheckBox)
        Dim pair2 As KeyValuePair(Of IntPtr, CCheckBox)
        Dim ctrl2 As Control
        For Each pair2 In Me._OCheckBox

            ctrl2 = Control.FromHandle(pair2.Key)
            If Not ctrl2 Is Nothing Then
                RemoveHandler ctrl2.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl2.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._ORadioButton Is Nothing Then Me._ORadioButton = New Dictionary(Of IntPtr, CRadioButton)
        Dim pair3 As KeyValuePair(Of IntPtr, CRadioButton)
        Dim ctrl3 As Control
        For Each pair3 In Me._ORadioButton

            ctrl3 = Control.FromHandle(pair3.Key)
            If Not ctrl3 Is Nothing Then
                RemoveHandler ctrl3.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl3.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OTabControl Is Nothing Then Me._OTabControl = New Dictionary(Of IntPtr, CTabControl)
        Dim pair4 As KeyValuePair(Of IntPtr, CTabControl)
        Dim ctrl4 As Control
        For Each pair4 In Me._OTabControl

            ctrl4 = Control.FromHandle(pair4.Key)
            If Not ctrl4 Is Nothing Then
                RemoveHandler ctrl4.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl4.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OTabPage Is Nothing Then Me._OTabPage = New Dictionary(Of IntPtr, CTabPage)
        Dim pair5 As KeyValuePair(Of IntPtr, CTabPage)
        Dim ctrl5 As Control
        For Each pair5 In Me._OTabPage

            ctrl5 = Control.FromHandle(pair5.Key)
            If Not ctrl5 Is Nothing Then
                RemoveHandler ctrl5.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl5.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OComboBox Is Nothing Then Me._OComboBox = New Dictionary(Of IntPtr, CComboBox)
        Dim pair6 As KeyValuePair(Of IntPtr, CComboBox)
        Dim ctrl6 As Control
        For Each pair6 In Me._OComboBox

            ctrl6 = Control.FromHandle(pair6.Key)
            If Not ctrl6 Is Nothing Then
                RemoveHandler ctrl6.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl6.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OToolStripComboBoxControl Is Nothing Then Me._OToolStripComboBoxControl = New Dictionary(Of IntPtr, CToolStripComboBoxControl)
        Dim pair7 As KeyValuePair(Of IntPtr, CToolStripComboBoxControl)
        Dim ctrl7 As Control
        For Each pair7 In Me._OToolStripComboBoxControl

            ctrl7 = Control.FromHandle(pair7.Key)
            If Not ctrl7 Is Nothing Then
                RemoveHandler ctrl7.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl7.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._ODateTimePicker Is Nothing Then Me._ODateTimePicker = New Dictionary(Of IntPtr, CDateTimePicker)
        Dim pair8 As KeyValuePair(Of IntPtr, CDateTimePicker)
        Dim ctrl8 As Control
        For Each pair8 In Me._ODateTimePicker

            ctrl8 = Control.FromHandle(pair8.Key)
            If Not ctrl8 Is Nothing Then
                RemoveHandler ctrl8.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl8.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OProgressBar Is Nothing Then Me._OProgressBar = New Dictionary(Of IntPtr, CProgressBar)
        Dim pair9 As KeyValuePair(Of IntPtr, CProgressBar)
        Dim ctrl9 As Control
        For Each pair9 In Me._OProgressBar

            ctrl9 = Control.FromHandle(pair9.Key)
            If Not ctrl9 Is Nothing Then
                RemoveHandler ctrl9.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl9.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OListView Is Nothing Then Me._OListView = New Dictionary(Of IntPtr, CListView)
        Dim pair10 As KeyValuePair(Of IntPtr, CListView)
        Dim ctrl10 As Control
        For Each pair10 In Me._OListView

            ctrl10 = Control.FromHandle(pair10.Key)
            If Not ctrl10 Is Nothing Then
                RemoveHandler ctrl10.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl10.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._ONumericUpDown Is Nothing Then Me._ONumericUpDown = New Dictionary(Of IntPtr, CNumericUpDown)
        Dim pair11 As KeyValuePair(Of IntPtr, CNumericUpDown)
        Dim ctrl11 As Control
        For Each pair11 In Me._ONumericUpDown

            ctrl11 = Control.FromHandle(pair11.Key)
            If Not ctrl11 Is Nothing Then
                RemoveHandler ctrl11.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl11.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OTreeView Is Nothing Then Me._OTreeView = New Dictionary(Of IntPtr, CTreeView)
        Dim pair12 As KeyValuePair(Of IntPtr, CTreeView)
        Dim ctrl12 As Control
        For Each pair12 In Me._OTreeView

            ctrl12 = Control.FromHandle(pair12.Key)
            If Not ctrl12 Is Nothing Then
                RemoveHandler ctrl12.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl12.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OMenuStrip Is Nothing Then Me._OMenuStrip = New Dictionary(Of IntPtr, CMenuStrip)
        Dim pair13 As KeyValuePair(Of IntPtr, CMenuStrip)
        Dim ctrl13 As Control
        For Each pair13 In Me._OMenuStrip

            ctrl13 = Control.FromHandle(pair13.Key)
            If Not ctrl13 Is Nothing Then
                RemoveHandler ctrl13.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl13.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._ODataGridView Is Nothing Then Me._ODataGridView = New Dictionary(Of IntPtr, CDataGridView)
        Dim pair14 As KeyValuePair(Of IntPtr, CDataGridView)
        Dim ctrl14 As Control
        For Each pair14 In Me._ODataGridView

            ctrl14 = Control.FromHandle(pair14.Key)
            If Not ctrl14 Is Nothing Then
                RemoveHandler ctrl14.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl14.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OCheckedListBox Is Nothing Then Me._OCheckedListBox = New Dictionary(Of IntPtr, CCheckedListBox)
        Dim pair15 As KeyValuePair(Of IntPtr, CCheckedListBox)
        Dim ctrl15 As Control
        For Each pair15 In Me._OCheckedListBox

            ctrl15 = Control.FromHandle(pair15.Key)
            If Not ctrl15 Is Nothing Then
                RemoveHandler ctrl15.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl15.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OToolStrip Is Nothing Then Me._OToolStrip = New Dictionary(Of IntPtr, CToolStrip)
        Dim pair16 As KeyValuePair(Of IntPtr, CToolStrip)
        Dim ctrl16 As Control
        For Each pair16 In Me._OToolStrip

            ctrl16 = Control.FromHandle(pair16.Key)
            If Not ctrl16 Is Nothing Then
                RemoveHandler ctrl16.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl16.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OScrollBar Is Nothing Then Me._OScrollBar = New Dictionary(Of IntPtr, CScrollBar)
        Dim pair17 As KeyValuePair(Of IntPtr, CScrollBar)
        Dim ctrl17 As Control
        For Each pair17 In Me._OScrollBar

            ctrl17 = Control.FromHandle(pair17.Key)
            If Not ctrl17 Is Nothing Then
                RemoveHandler ctrl17.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl17.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OPanel Is Nothing Then Me._OPanel = New Dictionary(Of IntPtr, CPanel)
        Dim pair18 As KeyValuePair(Of IntPtr, CPanel)
        Dim ctrl18 As Control
        For Each pair18 In Me._OPanel

            ctrl18 = Control.FromHandle(pair18.Key)
            If Not ctrl18 Is Nothing Then
                RemoveHandler ctrl18.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl18.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OGroupBox Is Nothing Then Me._OGroupBox = New Dictionary(Of IntPtr, CGroupBox)
        Dim pair19 As KeyValuePair(Of IntPtr, CGroupBox)
        Dim ctrl19 As Control
        For Each pair19 In Me._OGroupBox

            ctrl19 = Control.FromHandle(pair19.Key)
            If Not ctrl19 Is Nothing Then
                RemoveHandler ctrl19.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl19.ControlAdded, AddressOf OnControlAdded
            End If
        Next

        If Me._OLabel Is Nothing Then Me._OLabel = New Dictionary(Of IntPtr, CLabel)
        Dim pair20 As KeyValuePair(Of IntPtr, CLabel)
        Dim ctrl20 As Control
        For Each pair20 In Me._OLabel

            ctrl20 = Control.FromHandle(pair20.Key)
            If Not ctrl20 Is Nothing Then
                RemoveHandler ctrl20.ControlAdded, AddressOf OnControlAdded
                AddHandler ctrl20.ControlAdded, AddressOf OnControlAdded
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs when a hooked container gains a child. It registers e.Control if its type name matches
    ''' a supported type, then hooks e.Control's own ControlAdded so its future children are handled
    ''' too. Each registration sits in a Try that swallows failures, including the ArgumentException
    ''' for a handle already registered. Only the added control is examined; controls it already
    ''' contains are not walked.
    ''' </summary>
    Private Sub OnControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
        Dim sCntrName As String

        If Me._OButton Is Nothing Then Me._OButton = New Dictionary(Of IntPtr, CButton)
        If Me._OCheckBox Is Nothing Then Me._OCheckBox = New Dictionary(Of IntPtr, CCheckBox)
        If Me._ORadioButton Is Nothing Then Me._ORadioButton = New Dictionary(Of IntPtr, CRadioButton)
        If Me._OTabControl Is Nothing Then Me._OTabControl = New Dictionary(Of IntPtr, CTabControl)
        If Me._OTabPage Is Nothing Then Me._OTabPage = New Dictionary(Of IntPtr, CTabPage)
        If Me._OComboBox Is Nothing Then Me._OComboBox = New Dictionary(Of IntPtr, CComboBox)
        If Me._OToolStripComboBoxControl Is Nothing Then Me._OToolStripComboBoxControl = New Dictionary(Of IntPtr, CToolStripComboBoxControl)
        If Me._ODateTimePicker Is Nothing Then Me._ODateTimePicker = New Dictionary(Of IntPtr, CDateTimePicker)
        If Me._OProgressBar Is Nothing Then Me._OProgressBar = New Dictionary(Of IntPtr, CProgressBar)
        If Me._OListView Is Nothing Then Me._OListView = New Dictionary(Of IntPtr, CListView)
        If Me._ONumericUpDown Is Nothing Then Me._ONumericUpDown = New Dictionary(Of IntPtr, CNumericUpDown)
        If Me._OTreeView Is Nothing Then Me._OTreeView = New Dictionary(Of IntPtr, CTreeView)
        If Me._OMenuStrip Is Nothing Then Me._OMenuStrip = New Dictionary(Of IntPtr, CMenuStrip)
        If Me._ODataGridView Is Nothing Then Me._ODataGridView = New Dictionary(Of IntPtr, CDataGridView)
        If Me._OCheckedListBox Is Nothing Then Me._OCheckedListBox = New Dictionary(Of IntPtr, CCheckedListBox)
        If Me._OToolStrip Is Nothing Then Me._OToolStrip = New Dictionary(Of IntPtr, CToolStrip)
        If Me._OScrollBar Is Nothing Then Me._OScrollBar = New Dictionary(Of IntPtr, CScrollBar)
        If Me._OPanel Is Nothing Then Me._OPanel = New Dictionary(Of IntPtr, CPanel)
        If Me._OGroupBox Is Nothing Then Me._OGroupBox = New Dictionary(Of IntPtr, CGroupBox)
        If Me._OLabel Is Nothing Then Me._OLabel = New Dictionary(Of IntPtr, CLabel)

        ' The matching is exact and lower-cased, as in Add.
        sCntrName = e.Control.GetType.Name.ToLower

        If sCntrName = "button" Then
            Try
                ' Reading e.Control.Handle creates the control's window if it does not exist yet,
                ' so the wrapper always receives a real handle.
                Me._OButton.Add(e.Control.Handle, New CButton(e.Control.Handle, Me.ButtonImage))

                Me.AddControl(sCntrName, e.Control.Handle, Me.ButtonImage)

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "checkbox" Then
            Try
                Me._OCheckBox.Add(e.Control.Handle, New CCheckBox(e.Control.Handle, Me.CheckBoxImage))

                Me.AddControl(sCntrName, e.Control.Handle, Me.CheckBoxImage)

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "radiobutton" Then
            Try
                Me._ORadioButton.Add(e.Control.Handle, New CRadioButton(e.Control.Handle, Me.RadioButtonImage))

                Me.AddControl(sCntrName, e.Control.Handle, Me.RadioButtonImage)

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "tabcontrol" Then
            Try
                Me._OTabControl.Add(e.Control.Handle, New CTabControl(e.Control.Handle, Me.TabControlImage, Me.TabPageImage))
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "tabpage" Then
            Try
                Me._OTabPage.Add(e.Control.Handle, New CTabPage(e.Control.Handle, Me.TabControlImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "combobox" Then
            Try
                Me._OComboBox.Add(e.Control.Handle, New CComboBox(e.Control.Handle, Me.ComboBoxImage, Me.ComboBoxArrowImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "toolstripcomboboxcontrol" Then
            Try
                Me._OToolStripComboBoxControl.Add(e.Control.Handle, New CToolStripComboBoxControl(e.Control.Handle, Me.ComboBoxImage, Me.ComboBoxArrowImage))
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "datetimepicker" Then
            Try
                Me._ODateTimePicker.Add(e.Control.Handle, New CDateTimePicker(e.Control.Handle, Me.DateTimePickerImage, Me.DateTimePickerArrowImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "progressbar" Then
            Try
                Me._OProgressBar.Add(e.Control.Handle, New CProgressBar(e.Control.Handle, Me.ProgressBarImage, Me.ProgressBarChunkImage))
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "listview" Then
            Try
                Me._OListView.Add(e.Control.Handle, New CListView(e.Control.Handle, Me.ListViewImage, Me.CheckBoxImage))
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "numericupdown" Then
            Try
                If Not Me.NumericSpinDownImage Is Nothing And Not Me.NumericSpinUpImage Is Nothing And Not Me.ComboBoxImage Is Nothing Then
                    Me._ONumericUpDown.Add(e.Control.Handle, New CNumericUpDown(e.Control.Handle, Me.NumericSpinDownImage, Me.NumericSpinUpImage, Me.ComboBoxImage))
                ElseIf Not Me.ComboBoxImage Is Nothing And Not Me.ComboBoxArrowImage Is Nothing Then
                    Me._ONumericUpDown.Add(e.Control.Handle, New CNumericUpDown(e.Control.Handle, Me.ComboBoxArrowImage, Me.ComboBoxImage))
                End If

                e.Control.Refresh()
            Catch ex As Exception

            End Try

        ElseIf sCntrName = "treeview" Then
            Try
                Me._OTreeView.Add(e.Control.Handle, New CTreeView(e.Control.Handle, Me.CheckBoxImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "menustrip" Then
            Try
                Me._OMenuStrip.Add(e.Control.Handle, New CMenuStrip(e.Control.Handle, Me.ButtonImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "datagridview" Then
            Try
                Me._ODataGridView.Add(e.Control.Handle, New CDataGridView(e.Control.Handle, Me.ListViewImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "checkedlistbox" Then
            Try
                Me._OCheckedListBox.Add(e.Control.Handle, New CCheckedListBox(e.Control.Handle, Me.CheckBoxImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "toolstrip" Then
            Try
                Me._OToolStrip.Add(e.Control.Handle, New CToolStrip(e.Control.Handle, Me.ButtonImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "vscrollbar" Then
            ' Only the names vscrollbar and hscrollbar are recognised here; a type named exactly
            ' ScrollBar, which Add accepts, is not registered by this handler.
            Try
                Me._OScrollBar.Add(e.Control.Handle, New CScrollBar(e.Control.Handle, Orientation.Vertical, Me.ScrollArrowImage, Me.ScrollThumbImage, Me.ScrollTrackImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "hscrollbar" Then
            Try
                Me._OScrollBar.Add(e.Control.Handle, New CScrollBar(e.Control.Handle, Orientation.Horizontal, Me.ScrollArrowImage, Me.ScrollThumbImage, Me.ScrollTrackImage))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "panel" Then
            Try
                Me._OPanel.Add(e.Control.Handle, New CPanel(e.Control.Handle, Me.StyleColor))

                e.Control.Refresh()
            Catch ex As Exception

            End Try

        ElseIf sCntrName = "groupbox" Then
            Try
                Me._OGroupBox.Add(e.Control.Handle, New CGroupBox(e.Control.Handle, Me.StyleColor))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        ElseIf sCntrName = "label" Then
            Try
                Me._OLabel.Add(e.Control.Handle, New CLabel(e.Control.Handle, Me.StyleColor))

                e.Control.Refresh()
            Catch ex As Exception

            End Try
        End If
        ' Runs for every added control, registered or not, so any container can report its later
        ' children.
        AddHandler e.Control.ControlAdded, AddressOf OnControlAdded

    End Sub

    ''' <summary>
    ''' Passed to CButton, CMenuStrip and CToolStrip wrappers and used by OnDrawItem; each frame is
    ''' picked by index, clamped against Count with Math.Min.
    ''' </summary>
    Public Property ButtonImage() As CButtonImage
        Get
            Return Me._ButtonImage
        End Get
        Set(ByVal Value As CButtonImage)
            Me._ButtonImage = Value
        End Set
    End Property

    Public Property CheckBoxImage() As CCheckBoxImage
        Get
            Return Me._CheckBoxImage
        End Get
        Set(ByVal Value As CCheckBoxImage)
            Me._CheckBoxImage = Value
        End Set
    End Property

    Public Property RadioButtonImage() As CRadioButtonImage
        Get
            Return Me._RadioButtonImage
        End Get
        Set(ByVal Value As CRadioButtonImage)
            Me._RadioButtonImage = Value
        End Set
    End Property

    Public Property TabControlImage() As CTabControlImage
        Get
            Return Me._TabControlImage
        End Get
        Set(ByVal Value As CTabControlImage)
            Me._TabControlImage = Value
        End Set
    End Property

    Public Property TabPageImage() As CTabPageImage
        Get
            Return Me._TabPageImage
        End Get
        Set(ByVal Value As CTabPageImage)
            Me._TabPageImage = Value
        End Set
    End Property

    ''' <summary>
    ''' ComboBoxImage is also handed to CNumericUpDown by both of its constructors.
    ''' </summary>
    Public Property ComboBoxImage() As CComboBoxImage
        Get
            Return Me._ComboBoxImage
        End Get
        Set(ByVal Value As CComboBoxImage)
            Me._ComboBoxImage = Value
        End Set
    End Property

    Public Property ComboBoxArrowImage() As CComboBoxArrowImage
        Get
            Return Me._ComboBoxArrowImage
        End Get
        Set(ByVal Value As CComboBoxArrowImage)
            Me._ComboBoxArrowImage = Value
        End Set
    End Property

    Public Property DateTimePickerImage() As CDateTimePickerImage
        Get
            Return Me._DateTimePickerImage
        End Get
        Set(ByVal Value As CDateTimePickerImage)
            Me._DateTimePickerImage = Value
        End Set
    End Property

    Public Property DateTimePickerArrowImage() As CDateTimePickerArrowImage
        Get
            Return Me._DateTimePickerArrowImage
        End Get
        Set(ByVal Value As CDateTimePickerArrowImage)
            Me._DateTimePickerArrowImage = Value
        End Set
    End Property

    Public Property ProgressBarImage() As CProgressBarImage
        Get
            Return Me._ProgressBarImage
        End Get
        Set(ByVal Value As CProgressBarImage)
            Me._ProgressBarImage = Value
        End Set
    End Property

    Public Property ProgressBarChunkImage() As CProgressBarChunkImage
        Get
            Return Me._ProgressBarChunkImage
        End Get
        Set(ByVal Value As CProgressBarChunkImage)
            Me._ProgressBarChunkImage = Value
        End Set
    End Property

    Public Property ListViewImage() As CListViewImage
        Get
            Return Me._ListViewImage
        End Get
        Set(ByVal Value As CListViewImage)
            Me._ListViewImage = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set directly; when both spin images and ComboBoxImage are present, NumericUpDown
    ''' controls use the three-image constructor.
    ''' </summary>
    Public Property NumericSpinDownImage() As CNumericSpinDownImage
        Get
            Return Me._NumericSpinDownImage
        End Get
        Set(ByVal Value As CNumericSpinDownImage)
            Me._NumericSpinDownImage = Value
        End Set
    End Property

    Public Property NumericSpinUpImage() As CNumericSpinUpImage
        Get
            Return Me._NumericSpinUpImage
        End Get
        Set(ByVal Value As CNumericSpinUpImage)
            Me._NumericSpinUpImage = Value
        End Set
    End Property

    Public Property ScrollTrackImage() As CScrollTrackImage
        Get
            Return Me._ScrollTrackImage
        End Get
        Set(ByVal Value As CScrollTrackImage)
            Me._ScrollTrackImage = Value
        End Set
    End Property

    Public Property ScrollThumbImage() As CScrollThumbImage
        Get
            Return Me._ScrollThumbImage
        End Get
        Set(ByVal Value As CScrollThumbImage)
            Me._ScrollThumbImage = Value
        End Set
    End Property

    Public Property ScrollArrowImage() As CScrollArrowImage
        Get
            Return Me._ScrollArrowImage
        End Get
        Set(ByVal Value As CScrollArrowImage)
            Me._ScrollArrowImage = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by both SkinFile and LoadSkinImage; ApplySkin reads WindowBKColor from it.
    ''' </summary>
    Public Property StyleColor() As CStyleColor
        Get
            Return Me._StyleColor
        End Get
        Set(ByVal Value As CStyleColor)
            Me._StyleColor = Value
        End Set
    End Property

    Public Property FrameCaption() As CFrameCaption
        Get
            Return Me._FrameCaption
        End Get
        Set(ByVal Value As CFrameCaption)
            Me._FrameCaption = Value
        End Set
    End Property

    Public Property FrameLeft() As CFrameLeft
        Get
            Return Me._FrameLeft
        End Get
        Set(ByVal Value As CFrameLeft)
            Me._FrameLeft = Value
        End Set
    End Property

    Public Property FrameRight() As CFrameRight
        Get
            Return Me._FrameRight
        End Get
        Set(ByVal Value As CFrameRight)
            Me._FrameRight = Value
        End Set
    End Property

    Public Property FrameBottom() As CFrameBottom
        Get
            Return Me._FrameBottom
        End Get
        Set(ByVal Value As CFrameBottom)
            Me._FrameBottom = Value
        End Set
    End Property

    Public Property CloseButton() As CCloseButton
        Get
            Return Me._CloseButton
        End Get
        Set(ByVal Value As CCloseButton)
            Me._CloseButton = Value
        End Set
    End Property

    ''' <summary>
    ''' MinButton's frame width (Image.Width / Count) and its Image.Height size all three caption
    ''' button rectangles in OnNonClientAreaPaint, so the close and maximize images are drawn into
    ''' rectangles measured from this strip.
    ''' </summary>
    Public Property MinButton() As CMinButton
        Get
            Return Me._MinButton
        End Get
        Set(ByVal Value As CMinButton)
            Me._MinButton = Value
        End Set
    End Property

    Public Property MaxButton() As CMaxButton
        Get
            Return Me._MaxButton
        End Get
        Set(ByVal Value As CMaxButton)
            Me._MaxButton = Value
        End Set
    End Property

    Public Property RestoreButton() As CRestoreButton
        Get
            Return Me._RestoreButton
        End Get
        Set(ByVal Value As CRestoreButton)
            Me._RestoreButton = Value
        End Set
    End Property

    ''' <summary>
    ''' Private accessors over the rectangle fields; recCls reads and writes _recClose.
    ''' </summary>
    Private Property recMax() As Rectangle
        Get
            Return _recMax
        End Get
        Set(ByVal Value As Rectangle)
            _recMax = Value
        End Set
    End Property

    Private Property recMin() As Rectangle
        Get
            Return _recMin
        End Get
        Set(ByVal Value As Rectangle)
            _recMin = Value
        End Set
    End Property

    Private Property recCls() As Rectangle
        Get
            Return _recClose

        End Get
        Set(ByVal Value As Rectangle)
            _recClose = Value
        End Set
    End Property

    Private Property recIcon() As Rectangle
        Get
            Return _recIcon
        End Get
        Set(ByVal Value As Rectangle)
            _recIcon = Value
        End Set
    End Property


    ''' <summary>
    ''' Stops the timer first when the tick count is above zero, then calls DrawUtil.SetTimer for
    ''' timer 66 on _HwndParent with no callback, so ticks arrive as WM_TIMER in WndProc.
    ''' </summary>
    Private Sub startTimer()
        If Me._buttonTimer > 0 Then
            Me.stopTimer()
        End If
        DrawUtil.SetTimer(_HwndParent, 66, 100, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Kills timer 66 and resets the counter only while the count is above zero; otherwise it does
    ''' nothing.
    ''' </summary>
    Private Sub stopTimer()
        If Me._buttonTimer > 0 Then
            DrawUtil.KillTimer(_HwndParent, 66)
            Me._buttonTimer = 0
        End If
    End Sub

    ''' <summary>
    ''' Routes the non-client messages of the assigned window to the skin handlers; any message
    ''' without a case goes to the base.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg

            ' WmNCCalcSize resizes the client area before the default handler runs.
            Case &H83 ' WM_NCCALCSIZE: decide size of non-client area
                Me.WmNCCalcSize(m)


            ' Two hit codes are kept: the window's default code, and this class's own
            ' caption-button test on the cursor position. When the cursor is over a caption
            ' button, that code is returned; otherwise the default code is written and the base
            ' handler also runs.
            Case &H84 ' WM_NCHITTEST
                Me._eLastWindowHit = CType(DrawUtil.DefWindowProc(m.HWnd, m.Msg, m.WParam, m.LParam).ToInt32(), DrawUtil.HIT_CONSTANTS)
                Me._eLastButtonHit = hitTest()

                If Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTCLOSE OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                    m.Result = New IntPtr(CInt(Me._eLastButtonHit))

                Else
                    m.Result = New IntPtr(CInt(Me._eLastWindowHit))
                    MyBase.WndProc(m)

                End If

            Case &HA3 ' WM_NCLBUTTONDBLCLK
                If (DrawUtil.mouseButtonsSwitched() AndAlso (m.Msg = &HA6)) OrElse ((Not DrawUtil.mouseButtonsSwitched()) AndAlso (m.Msg = &HA3)) Then
                    ' a double click in the caption toggles maximize/restore.
                    If Me._eLastWindowHit = DrawUtil.HIT_CONSTANTS.HTCAPTION Then
                        ' A double click whose default hit code was HTCAPTION flips the form
                        ' between Maximized and Normal through WindowState; a Minimized form
                        ' becomes Maximized.
                        Dim cfrm As Form = Control.FromHandle(_HwndParent)
                        If cfrm IsNot Nothing Then
                            If cfrm.WindowState = FormWindowState.Maximized Then
                                cfrm.WindowState = FormWindowState.Normal
                            Else
                                cfrm.WindowState = FormWindowState.Maximized
                            End If
                        End If
                    Else
                        MyBase.WndProc(m)
                    End If
                Else
                    ' send on to Windows for default handling
                    MyBase.WndProc(m)
                End If

            Case &H85 ' WM_NCPAINT: paint non-client area
                Me.WmNCPaint(m)

            Case &H86 ' WM_NCACTIVATE
                Me.WmNCActivate(m)

            Case &HC ' WM_SETTEXT: redraw non-client area when the text on a window changes
                Me.WmSetText(m)

            ' Hovering a caption button starts the tick timer and forces a synchronous frame
            ' redraw. WmNcMouseMove then draws the hover states, and the base handler still
            ' receives the message.
            Case &HA0 ' WM_NCMOUSEMOVE
                Me._eLastButtonHit = hitTest()

                If Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTCLOSE OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                    Me.startTimer()
                    Me.InvalidWindow(Me._HwndParent)
                End If

                Me.WmNcMouseMove(m)

                MyBase.WndProc(m)

            ' Each tick increments the counter and tests the cursor again. Moving to another
            ' button, or off every button, stops the timer and redraws; staying on the same button
            ' stops the timer once the count passes 500, without a redraw.
            Case &H113 ' WM_TIMER
                Me._buttonTimer += 1
                Dim newHit As DrawUtil.HIT_CONSTANTS = Me.hitTest()

                If newHit = DrawUtil.HIT_CONSTANTS.HTCLOSE OrElse newHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON OrElse newHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                    If newHit <> Me._eLastButtonHit Then
                        ' new button.
                        Me.stopTimer()
                        Me.InvalidWindow(Me._HwndParent)
                    ElseIf Me._buttonTimer > 500 Then
                        Me.stopTimer()
                    End If
                Else
                    ' not in button.  stop any timer, redraw if needed.
                    Me.stopTimer()
                    Me.InvalidWindow(Me._HwndParent)
                End If

                MyBase.WndProc(m)

            Case &H2A2 ' WM_NCMOUSELEAVE: track when the mouse leaves the non-client area
                Me.WmNCMouseLeave(m)


            ' The pressed button is drawn at once. When the cursor is over one of this class's
            ' buttons, the message is consumed, so the default caption-button handling does not
            ' run.
            Case &HA1 ' WM_NCLBUTTONDOWN
                If (DrawUtil.mouseButtonsSwitched() AndAlso (m.Msg = &HA4)) OrElse ((Not DrawUtil.mouseButtonsSwitched()) AndAlso (m.Msg = &HA1)) Then
                    ' draw the pressed caption button.
                    Me._eLastButtonHit = hitTest()

                    If Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                        Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.preesed)
                    ElseIf Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON Then
                        Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.preesed)
                    ElseIf Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTCLOSE Then
                        Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.preesed)
                    End If

                    If Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTCLOSE OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                        ' eat messages over the buttons (don't pass to DefWndProc)
                        m.Result = Me.msg_success

                    ElseIf Me._eLastWindowHit = DrawUtil.HIT_CONSTANTS.HTCLOSE OrElse Me._eLastWindowHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON OrElse Me._eLastWindowHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                        ' The default handler saw a system caption button where none of this
                        ' class's buttons is, so the message is dropped and only a redraw follows.
                        Me.InvalidWindow(Me._HwndParent)
                    Else
                        ' send on to Windows for default handling
                        MyBase.WndProc(m)

                    End If
                Else
                    ' send on to Windows for default handling
                    MyBase.WndProc(m)
                End If

                ' Every path ends with a synchronous frame redraw, which repaints the button
                ' states from the current cursor and mouse-button state.
                Me.InvalidWindow(Me._HwndParent)

            ' The release acts on _eLastButtonHit from the earlier hit test or press, without a
            ' new test. Close and minimize are posted as WM_SYSCOMMAND; maximize toggles
            ' WindowState directly.
            Case &HA2 ' WM_NCLBUTTONUP
                If (DrawUtil.mouseButtonsSwitched() AndAlso (m.Msg = &HA5)) OrElse ((Not DrawUtil.mouseButtonsSwitched()) AndAlso (m.Msg = &HA2)) Then
                    If Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTCLOSE Then
                        Me.windowMessage(61536) ' SC_CLOSE
                    ElseIf Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMINBUTTON Then
                        Me.windowMessage(61472) ' SC_MINIMIZE
                    ElseIf Me._eLastButtonHit = DrawUtil.HIT_CONSTANTS.HTMAXBUTTON Then
                        Dim cfrm As Form = Control.FromHandle(_HwndParent)
                        If cfrm IsNot Nothing Then
                            If cfrm.WindowState = FormWindowState.Maximized Then
                                cfrm.WindowState = FormWindowState.Normal
                            Else
                                cfrm.WindowState = FormWindowState.Maximized
                            End If
                        End If

                        Me.InvalidWindow(Me._HwndParent)
                    Else
                        ' send on to Windows for default handling
                        MyBase.WndProc(m)
                    End If

                Else
                    ' send on to Windows for default handling
                    MyBase.WndProc(m)
                End If

                Me.InvalidWindow(Me._HwndParent)

            ' Message &HAE is returned without any processing, so the default handler never sees
            ' it.
            Case &HAE ' themed caption redraw, eaten
                Return

            ' System commands, including those posted by windowMessage, go to default processing.
            Case &H112 ' WM_SYSCOMMAND
                Me.WmSysCommand(m)

            ' The window moved or resized, so the client area is invalidated after the default
            ' handling.
            Case &H47 ' WM_WINDOWPOSCHANGED
                Me.WmWindowPosChanged(m)


            Case &H14 ' WM_ERASEBKGND
                Me.WmEraseBkgnd(m)

            Case Else 'Let the system deal with it normally
                MyBase.WndProc(m)
        End Select

    End Sub

    ''' <summary>
    ''' Lets the default handler finish the move or resize first, then invalidates the client area
    ''' so it repaints at the new size.
    ''' </summary>
    Private Sub WmWindowPosChanged(ByRef m As Message)
        MyBase.WndProc(m)
        Dim frm As Control = Control.FromHandle(m.HWnd)

        If frm IsNot Nothing Then
            frm.Invalidate()
        End If
    End Sub

    Private Sub WmEraseBkgnd(ByRef m As Message)
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Default processing only, through DefWndProc rather than the base WndProc.
    ''' </summary>
    Private Sub WmSysCommand(ByRef m As Message)
        DefWndProc(m)
    End Sub

    ''' <summary>
    ''' Converts the screen point in LParam to window coordinates, pairs it with WParam's hit code,
    ''' and lets OnNonClientMouseDown decide. DefWndProc runs only when Handled stays False, and
    ''' m.Result is then set to msg_success on every path.
    ''' </summary>
    Private Sub WmNCLButtonDown(ByRef m As Message)
        Dim args As NonClientMouseEventArgs
        Dim clientPoint As System.Drawing.Point = Me.ScreenToWindow(New System.Drawing.Point(m.LParam.ToInt32()))
        args = New NonClientMouseEventArgs(MouseButtons.Left, 1, clientPoint.X, clientPoint.Y, 0, m.WParam.ToInt32())

        Me.OnNonClientMouseDown(args)
        If Not args.Handled Then
            Me.DefWndProc(m)
        End If

        m.Result = Me.msg_success
    End Sub

    ''' <summary>
    ''' Forwards the leave notification; OnNonClientMouseLeave ignores it unless tracking is on.
    ''' </summary>
    Private Sub WmNCMouseLeave(ByRef m As Message)
        Me.OnNonClientMouseLeave(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The default handler runs first so the new text is stored, then the whole frame is repainted
    ''' so DrawTitle reads the new title through GetWindowText.
    ''' </summary>
    Private Sub WmSetText(ByRef m As Message)
        Me.DefWndProc(m)
        Me.PaintNonClientArea(m.HWnd, New IntPtr(1))
    End Sub

    ''' <summary>
    ''' A minimized form gets default activation handling. Otherwise the whole frame is repainted
    ''' with the skin and the default handling is skipped, so Windows does not draw its own active
    ''' or inactive caption over it. Handles with no managed Form go to the base.
    ''' </summary>
    Private Sub WmNCActivate(ByRef m As Message)
        ' don't do default handler (which draws caption)
        Dim frm As Form = Control.FromHandle(m.HWnd)
        If frm Is Nothing Then
            MyBase.WndProc(m)

        ElseIf frm.WindowState = FormWindowState.Minimized Then
            Me.DefWndProc(m)

        Else
            Me.PaintNonClientArea(m.HWnd, New IntPtr(1))

            m.Result = Me.msg_success
        End If
    End Sub

    ''' <summary>
    ''' wParam carries WM_NCPAINT's update region and is passed on as the clipping hint.
    ''' </summary>
    Private Sub WmNCPaint(ByRef m As Message)
        ' update the caption
        Me.PaintNonClientArea(m.HWnd, m.WParam)

        m.Result = Me.msg_success
    End Sub


    ''' <summary>
    ''' Posts, rather than sends, WM_SYSCOMMAND to _HwndParent, so the command runs after the
    ''' current message returns; sysCommand is the SC_ value.
    ''' </summary>
    Private Sub windowMessage(ByVal sysCommand As Integer)
        DrawUtil.PostMessage(Me._HwndParent, &H112, sysCommand, 0) ' WM_SYSCOMMAND
    End Sub

    ''' <summary>
    ''' Classifies a window-relative point: caption buttons first, then the icon (except on tool
    ''' windows), then resize borders for sizable styles, then the caption strip, the client area
    ''' and the border. On a 400×300 sizable window with BorderSize 1×1, (0,150) gives HTLEFT,
    ''' (399,299) gives HTBOTTOMRIGHT, (200,10) gives HTCAPTION and (200,150) gives HTCLIENT.
    ''' </summary>
    Protected Overridable Function OnNonClientAreaHitTest(ByVal p As Point) As Integer
        If Me.recCls.Contains(p) Then
            ' p is within the close button
            Return DrawUtil.HIT_CONSTANTS.HTCLOSE

        ElseIf Me.recMax.Contains(p) Then
            ' p is within the max button
            Return DrawUtil.HIT_CONSTANTS.HTMAXBUTTON

        ElseIf Me.recMin.Contains(p) Then
            ' p is within the min button
            Return DrawUtil.HIT_CONSTANTS.HTMINBUTTON
        Else
            Dim frm As Form = Control.FromHandle(Me._HwndParent)
            Dim test As Boolean = (frm.FormBorderStyle = FormBorderStyle.FixedToolWindow OrElse frm.FormBorderStyle = FormBorderStyle.SizableToolWindow)

            If Not test AndAlso Me.recIcon.Contains(p) Then
                Return 3 ' HTSYSMENU
            End If


            Dim rr As DrawUtil.RECT
            DrawUtil.GetWindowRect(Me._HwndParent, rr)
            ' Offsetting by its own top-left moves the screen rectangle to 0,0, so r carries only
            ' the window's size.
            DrawUtil.OffsetRect(rr, -rr.left, -rr.top)
            Dim r As New Rectangle(0, 0, rr.right - rr.left, rr.bottom - rr.top)

            test = (frm.FormBorderStyle = FormBorderStyle.Sizable OrElse frm.FormBorderStyle = FormBorderStyle.SizableToolWindow)

            ' Fixed, dialog and borderless styles skip this block, so their edges fall through to
            ' the caption, client or HTBORDER tests.
            If test Then

                If p.X <= SystemInformation.BorderSize.Width Then

                    ' p is within the left border
                    If p.Y <= SystemInformation.BorderSize.Height Then

                        ' p is within the upper left corner
                        Return 13 ' HTTOPLEFT
                    ElseIf p.Y >= (r.Height - SystemInformation.BorderSize.Height) Then

                        ' p is within the lower left corner
                        Return 16 ' HTBOTTOMLEFT
                    Else
                        Return 10 ' HTLEFT
                    End If
                ElseIf p.X >= (r.Width - SystemInformation.BorderSize.Width) Then

                    ' p is within the right border
                    If p.Y <= SystemInformation.BorderSize.Height Then

                        ' p is within the upper right corner
                        Return 14 ' HTTOPRIGHT
                    ElseIf p.Y >= (r.Height - SystemInformation.BorderSize.Height) Then

                        ' p is within the lower right corner
                        Return 17 ' HTBOTTOMRIGHT
                    Else
                        Return 11 ' HTRIGHT
                    End If
                ElseIf p.Y <= SystemInformation.BorderSize.Height Then

                    ' p is within the top border
                    If p.X <= SystemInformation.BorderSize.Width Then

                        ' p is within the upper left corner
                        Return 13 ' HTTOPLEFT
                    ElseIf p.X >= (r.Width - SystemInformation.BorderSize.Width) Then

                        ' p is within the upper right corner
                        Return 14 ' HTTOPRIGHT
                    Else
                        Return 12 ' HTTOP
                    End If
                ElseIf p.Y >= (r.Height - SystemInformation.BorderSize.Height) Then

                    ' p is within the bottom border
                    If p.X <= SystemInformation.BorderSize.Width Then

                        ' p is within the lower left corner
                        Return 16 ' HTBOTTOMLEFT
                    ElseIf p.X >= (r.Width - SystemInformation.BorderSize.Width) Then

                        ' p is within the lower right corner
                        Return 17 ' HTBOTTOMRIGHT
                    Else

                        Return 15 ' HTBOTTOM
                    End If
                End If
            End If

            ' not within any border part: check the caption area
            Dim captionRect As Rectangle = New Rectangle(SystemInformation.BorderSize.Width, SystemInformation.BorderSize.Height, r.Width - (2 * SystemInformation.BorderSize.Width), 30 - SystemInformation.BorderSize.Height)

            ' The caption strip lies inside the side borders and ends at y 30, the height
            ' OnNonClientAreaPaint gives the caption image; with BorderSize 1 it covers y 1 to 29.
            If captionRect.Contains(p) Then
                Return DrawUtil.HIT_CONSTANTS.HTCAPTION
            End If

            ' not a window border part or a caption part
            ' so see if it is inside the overall window
            If (p.X > SystemInformation.BorderSize.Width AndAlso p.X < (r.Right - SystemInformation.BorderSize.Width)) AndAlso (p.Y < (r.Bottom - SystemInformation.BorderSize.Height)) Then

                ' A point below the caption, between the side borders and above the bottom border
                ' counts as client.
                Return DrawUtil.HIT_CONSTANTS.HTCLIENT
            End If

            ' must be elsewhere on the border
            Return 18 ' HTBORDER
        End If
    End Function

    ''' <summary>
    ''' New Point(Integer) takes X from LParam's low word and Y from its high word, giving the
    ''' screen point, which is then converted to window coordinates for the hit test.
    ''' </summary>
    Private Sub WmNCHitTest(ByRef m As Message)
        Dim screenPoint = New Point(m.LParam.ToInt32())
        Dim windowPoint As Point = Me.ScreenToWindow(screenPoint)
        m.Result = New IntPtr(Me.OnNonClientAreaHitTest(windowPoint))
    End Sub

    ''' <summary>
    ''' Subtracts the window's top-left from a screen point: with the window at (100,50), screen
    ''' point (130,60) becomes (30,10). WindowToScreen adds the offset back.
    ''' </summary>
    Private Function ScreenToWindow(ByVal screenPoint As Point) As Point
        Dim rw As DrawUtil.RECT

        DrawUtil.GetWindowRect(Me._HwndParent, rw)

        Return New Point(screenPoint.X - rw.left, screenPoint.Y - rw.top)
    End Function

    Private Function WindowToScreen(ByVal windowPoint As Point) As Point
        Dim rw As DrawUtil.RECT

        DrawUtil.GetWindowRect(Me._HwndParent, rw)

        Return New Point(rw.left + windowPoint.X, rw.top + windowPoint.Y)
    End Function

    ''' <summary>
    ''' Acts on the left button only. For each caption button it enters DepressButton's loop and, if
    ''' the release happens over the same button, sends the matching WM_SYSCOMMAND synchronously.
    ''' Handled is set in either case, so the default press handling is skipped.
    ''' </summary>
    Protected Overridable Sub OnNonClientMouseDown(ByVal args As NonClientMouseEventArgs)
        If args.Button <> MouseButtons.Left Then
            Return
        End If

        Select Case args.HitTest
            Case DrawUtil.HIT_CONSTANTS.HTCLOSE
                If Me.DepressButton(ThisCaptionButton.CloseButton) Then
                    DrawUtil.SendMessage(Me.Handle, &H112, 61536, 0) ' WM_SYSCOMMAND, SC_CLOSE
                End If

                ' don't do anything over the close button.
                args.Handled = True
            Case DrawUtil.HIT_CONSTANTS.HTMINBUTTON
                If Me.DepressButton(ThisCaptionButton.MinButton) Then
                    DrawUtil.SendMessage(Me.Handle, &H112, 61472, 0) ' WM_SYSCOMMAND, SC_MINIMIZE
                End If

                args.Handled = True
            Case DrawUtil.HIT_CONSTANTS.HTMAXBUTTON
                If Me.DepressButton(ThisCaptionButton.MaxButton) Then
                    ' SC_RESTORE or SC_MAXIMIZE
                    Dim lParamToSend As Integer = If((CType(Control.FromHandle(Me.Handle), Form).WindowState = FormWindowState.Maximized), 61728, 61488)
                    ' Restore is sent when the form is Maximized, and maximize in any other state,
                    ' including Minimized.
                    DrawUtil.SendMessage(Me.Handle, &H112, lParamToSend, 0)
                End If

                args.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Ignored unless HookMouseEvent turned tracking on; otherwise every button is redrawn in the
    ''' normal state.
    ''' </summary>
    Protected Overridable Sub OnNonClientMouseLeave(ByVal args As EventArgs)
        If Not Me.trakingMouse Then Return

        ' remove the hover state from the buttons and repaint
        Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.normal)
        Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.normal)
        Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.normal)
        Me.DrawButton(ThisCaptionButton.RestoreButton, ThisCaptionButtonState.normal)
    End Sub

    ''' <summary>
    ''' GetKeyState returns a negative value while the key is down. With swapped buttons the
    ''' physical right button is the primary one, so VK_RBUTTON is checked.
    ''' </summary>
    Private Function leftKeyPressed() As Boolean
        If DrawUtil.mouseButtonsSwitched() Then
            Return (DrawUtil.GetKeyState(2) < 0) ' VK_RBUTTON
        Else
            Return (DrawUtil.GetKeyState(1) < 0) ' VK_LBUTTON
        End If
    End Function

    ''' <summary>
    ''' Tests each button on its own against the point in args and draws it hovered or normal, so a
    ''' button the cursor has left loses its hover look on the next move.
    ''' </summary>
    Protected Overridable Sub OnNonClientMouseMove(ByVal args As MouseEventArgs)
        ' check close button
        If Me.recCls.Contains(args.X, args.Y) Then
            Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.over)

        Else
            Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.normal)
        End If

        ' check max button
        If Me.recMax.Contains(args.X, args.Y) Then
            Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.over)

        Else
            Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.normal)
        End If

        ' check min button
        If Me.recMin.Contains(args.X, args.Y) Then
            Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.over)

        Else
            Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.normal)
        End If
    End Sub


    ''' <summary>
    ''' Runs a modal loop that removes mouse messages from the queue until a left-button release.
    ''' The button is drawn pressed while the cursor is over it and normal when it leaves. Returns
    ''' True only if the release point lies inside the button's rectangle, so dragging off before
    ''' releasing cancels the action. The loop keeps polling while no message is waiting.
    ''' </summary>
    Protected Overridable Function DepressButton(ByVal btn As ThisCaptionButton) As Boolean
        ' operational flags
        Dim mouseUp As Boolean = False
        Dim mouseOver As Boolean = False

        Do
            Dim msg As New Message
            ' WM_MOUSEFIRST to WM_MOUSELAST, PM_REMOVE
            If DrawUtil.PeekMessage(msg, IntPtr.Zero, &H200, &H20D, 1) Then
                Select Case msg.Msg
                    Case &H202 ' WM_LBUTTONUP
                        Me.DrawButton(btn, ThisCaptionButtonState.normal)
                        mouseUp = True

                        ' The message carries client coordinates of the window it went to.
                        Dim pointLastClick As Point = New Point(msg.LParam.ToInt32)
                        ' Converts from msg.HWnd's client coordinates to screen coordinates, then
                        ' to this window's coordinates, the same space the button rectangles use.
                        DrawUtil.ClientToScreen(msg.HWnd, pointLastClick)
                        pointLastClick = Me.ScreenToWindow(pointLastClick)
                        Select Case btn
                            Case ThisCaptionButton.CloseButton
                                mouseOver = Me.recCls.Contains(pointLastClick)
                            Case ThisCaptionButton.MaxButton
                                mouseOver = Me.recMax.Contains(pointLastClick)
                            Case ThisCaptionButton.MinButton
                                mouseOver = Me.recMin.Contains(pointLastClick)
                            ' RestoreButton has no rectangle here, so mouseOver stays False for
                            ' it.
                            Case ThisCaptionButton.RestoreButton
                        End Select

                    Case &H200 ' WM_MOUSEMOVE
                        ' The message carries client coordinates of the window it went to.
                        Dim pointLastClick As Point = New Point(msg.LParam.ToInt32)
                        DrawUtil.ClientToScreen(msg.HWnd, pointLastClick)
                        pointLastClick = Me.ScreenToWindow(pointLastClick)

                        ' do things look like mouse is over the button?
                        Select Case btn
                            Case ThisCaptionButton.CloseButton
                                If Me.recCls.Contains(pointLastClick) Then
                                    Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.preesed)
                                Else
                                    Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.normal)

                                End If
                            Case ThisCaptionButton.MaxButton
                                If Me.recMax.Contains(pointLastClick) Then
                                    Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.preesed)
                                Else
                                    Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.normal)
                                End If
                            Case ThisCaptionButton.MinButton
                                If Me.recMin.Contains(pointLastClick) Then
                                    Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.preesed)
                                Else
                                    Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.normal)
                                End If
                            Case ThisCaptionButton.RestoreButton
                        End Select
                End Select
            End If
        Loop While (Not mouseUp)

        Return mouseOver
    End Function


    ''' <summary>
    ''' Draws one caption button state straight onto the window DC: frame 1 for normal, 2 for hover,
    ''' 4 for pressed, each clamped to Count. Returns quietly when no DC is available. Only close,
    ''' maximize and minimize have cases, and the Graphics is disposed before the DC is released.
    ''' </summary>
    Protected Sub DrawButton(ByVal btn As ThisCaptionButton, ByVal tcbs As ThisCaptionButtonState)
        ' acquire the window DC (DCX_WINDOW Or DCX_CACHE Or DCX_CLIPSIBLINGS Or DCX_INTERSECTRGN)
        Dim DC = DrawUtil.GetDCEx(Me._HwndParent, New IntPtr(1), 147)

        If DC.Equals(IntPtr.Zero) Then
            ' could not get device context.
            Return
        End If

        ' Create the Graphics object that does the GDI+ drawing
        Dim g As Graphics = Graphics.FromHdc(DC)

        Select Case btn
            Case ThisCaptionButton.CloseButton
                Select Case tcbs
                    Case ThisCaptionButtonState.normal
                        DrawUtil.DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 1), Me.CloseButton.stretchMargins, Me.recCls)
                    Case ThisCaptionButtonState.over
                        DrawUtil.DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 2), Me.CloseButton.stretchMargins, Me.recCls)
                    Case ThisCaptionButtonState.preesed
                        DrawUtil.DrawImage(g, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 4), Me.CloseButton.stretchMargins, Me.recCls)
                End Select


            Case ThisCaptionButton.MaxButton
                Select Case tcbs
                    Case ThisCaptionButtonState.normal
                        DrawUtil.DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 1), Me.MaxButton.stretchMargins, Me.recMax)
                    Case ThisCaptionButtonState.over
                        DrawUtil.DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 2), Me.MaxButton.stretchMargins, Me.recMax)
                    Case ThisCaptionButtonState.preesed
                        DrawUtil.DrawImage(g, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 4), Me.MaxButton.stretchMargins, Me.recMax)
                End Select

            Case ThisCaptionButton.MinButton
                Select Case tcbs
                    Case ThisCaptionButtonState.normal
                        DrawUtil.DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 1), Me.MinButton.stretchMargins, Me.recMin)
                    Case ThisCaptionButtonState.over
                        DrawUtil.DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 2), Me.MinButton.stretchMargins, Me.recMin)
                    Case ThisCaptionButtonState.preesed
                        DrawUtil.DrawImage(g, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 4), Me.MinButton.stretchMargins, Me.recMin)
                End Select

        End Select

        ' Dispose the Graphics object
        g.Dispose()

        ' must release DC as required.
        DrawUtil.ReleaseDC(Me._HwndParent, DC)
    End Sub


    ''' <summary>
    ''' Double-buffered frame painting. The client rectangle is first filled with the form's back
    ''' color, the current window image is copied into a memory bitmap of the window's size, and
    ''' OnNonClientAreaPaint draws the frame on that copy. The bitmap is then copied back in one
    ''' BitBlt, so the frame parts reach the screen together. An hRgn of 1 stands for the whole
    ''' window and builds no Region.
    ''' </summary>
    Private Sub PaintNonClientArea(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr)
        ' hWnd is form being painted
        ' hRgn is clipping area hint

        Dim rwindow As DrawUtil.RECT
        ' get window RECT in screen coords
        If DrawUtil.GetWindowRect(hWnd, rwindow) = 0 Then
            ' failure
            Return
        End If

        ' geometry retrieval.
        Dim rectWindow = New Rectangle(0, 0, rwindow.right - rwindow.left, rwindow.bottom - rwindow.top)

        ' early termination.
        If (rectWindow.Width = 0) OrElse (rectWindow.Height = 0) Then

            ' A zero width or height leaves nothing to draw and would call for a zero-sized
            ' bitmap.
            Return
        End If

        Dim region As Region = Nothing
        If Not hRgn.Equals(New IntPtr(1)) Then
            region = Region.FromHrgn(hRgn)
        End If

        ' Same DC flags as DrawButton, with hRgn passed as the clipping region.
        Dim hdc As IntPtr = DrawUtil.GetDCEx(hWnd, hRgn, 147)

        ' get device context and region for non-client area
        If hdc.Equals(IntPtr.Zero) Then
            ' no device context.  happens for minimized windows
            Return
        End If

        Dim bufferCanvas As IntPtr
        Dim buffer As IntPtr
        Try
            Dim frm As Form = Control.FromHandle(hWnd)
            If Not frm Is Nothing Then
                Dim createdGraphics As Graphics
                With frm
                    ' The client fill uses a separate Graphics and runs before the frame copy, so
                    ' the BitBlt below picks up the filled client area along with the frame.
                    createdGraphics = .CreateGraphics()
                    Using brush As New SolidBrush(frm.BackColor)
                        createdGraphics.FillRectangle(brush, frm.ClientRectangle)
                    End Using
                    createdGraphics.Dispose()
                End With

            End If

            ' create a memory device (estabish a canvas)
            bufferCanvas = DrawUtil.CreateCompatibleDC(hdc)
            buffer = DrawUtil.CreateCompatibleBitmap(hdc, rectWindow.Width, rectWindow.Height)

            Try
                ' select the created buffer bitmap into the memory device
                DrawUtil.SelectObject(bufferCanvas, buffer)

                ' copy the current frame into the buffer
                DrawUtil.BitBlt(bufferCanvas, 0, 0, rectWindow.Width, rectWindow.Height, hdc, 0, 0, DrawUtil.TernaryRasterOperations.SRCCOPY)

                ' canvas draws into the memory bitmap, so every frame part stays off screen until
                ' the copy back.
                Dim canvas As Graphics = Graphics.FromHdc(bufferCanvas)

                Me.OnNonClientAreaPaint(New NonClientPaintEventArgs(canvas, rectWindow, region))

                ' dispose of Graphics copy
                canvas.Dispose()

                ' copy the finished frame back to the window.
                DrawUtil.BitBlt(hdc, 0, 0, rectWindow.Width, rectWindow.Height, bufferCanvas, 0, 0, DrawUtil.TernaryRasterOperations.SRCCOPY)

            Finally
                ' The memory DC and then the buffer bitmap, no longer selected into it, are freed in
                ' this inner Finally, before the window DC is released in the outer one.
                DrawUtil.DeleteDC(bufferCanvas)
                DrawUtil.DeleteObject(buffer)
            End Try

        Finally
            ' Releasing the DC and disposing the region run even when painting throws.
            DrawUtil.ReleaseDC(Me.Handle, hdc)
            If region IsNot Nothing Then region.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Makes the client area cover the whole window. With wParam nonzero, the first two rectangles
    ''' of NCCALCSIZE_PARAMS become the proposed window position and size, and WVR_VALIDRECTS is
    ''' returned. With wParam zero, the RECT in lParam is rewritten with the same bounds. The frame
    ''' is then redrawn and the base handler runs.
    ''' </summary>
    Private Sub WmNCCalcSize(ByRef m As Message)

        If (m.WParam <> IntPtr.Zero) Then
            Dim csp As DrawUtil.NCCALCSIZE_PARAMS = CType(Marshal.PtrToStructure(m.LParam, GetType(DrawUtil.NCCALCSIZE_PARAMS)), DrawUtil.NCCALCSIZE_PARAMS)
            Dim wpos As DrawUtil.WINDOWPOS = CType(Marshal.PtrToStructure(csp.lppos, GetType(DrawUtil.WINDOWPOS)), DrawUtil.WINDOWPOS)
            ' calculateframesize turns a position and size into left, top, right and bottom: x
            ' 100, y 50, cx 400, cy 300 gives (100, 50, 500, 350).
            csp.rect0 = Me.calculateframesize(wpos.x, wpos.y, wpos.cx, wpos.cy)
            csp.rect1 = csp.rect0
            ' The edited structure is written back into the message's memory, so Windows sees the
            ' new rectangles.
            Marshal.StructureToPtr(csp, m.LParam, False)

            m.Result = New IntPtr(&H400) ' WVR_VALIDRECTS
        Else
            Dim r As DrawUtil.RECT = CType(m.GetLParam(GetType(DrawUtil.RECT)), DrawUtil.RECT)
            ' Width and height are rebuilt from the RECT, so the result equals the input
            ' rectangle.
            r = Me.calculateframesize(r.left, r.top, r.right - r.left, r.bottom - r.top)
            Marshal.StructureToPtr(r, m.LParam, True)

            m.Result = New IntPtr(0)

        End If


        Me.InvalidWindow(Me._HwndParent)
        MyBase.WndProc(m)


    End Sub

    ''' <summary>
    ''' Converts the screen point in LParam to window coordinates and passes it on as a mouse move
    ''' with no buttons.
    ''' </summary>
    Private Sub WmNcMouseMove(ByRef m As Message)
        Dim screenPoint = New Point(m.LParam.ToInt32())
        Dim windowPoint As Point = Me.ScreenToWindow(screenPoint)
        Me.OnNonClientMouseMove(New MouseEventArgs(MouseButtons.None, 0, windowPoint.X, windowPoint.Y, 0))
    End Sub

    ''' <summary>
    ''' Tests the current cursor position, not a message point, against the button rectangles in
    ''' close, maximize, minimize order; HTCLIENT stands for none of them.
    ''' </summary>
    Private Function hitTest() As DrawUtil.HIT_CONSTANTS
        Dim cursorPos As Point = Me.ScreenToWindow(Cursor.Position)

        If Me.recCls.Contains(cursorPos) Then
            Return DrawUtil.HIT_CONSTANTS.HTCLOSE
        ElseIf Me.recMax.Contains(cursorPos) Then
            Return DrawUtil.HIT_CONSTANTS.HTMAXBUTTON
        ElseIf Me.recMin.Contains(cursorPos) Then

            Return DrawUtil.HIT_CONSTANTS.HTMINBUTTON
        Else
            Return DrawUtil.HIT_CONSTANTS.HTCLIENT
        End If
    End Function


    ''' <summary>
    ''' Paints the skinned frame onto the buffer: a caption strip 30 pixels high across the full
    ''' width, 3-pixel left and right strips below it, and a 3-pixel bottom strip. It then lays out
    ''' the caption buttons, draws them normal, redraws the one under the cursor as hovered or
    ''' pressed, and finishes with the icon and title. Borderless forms get nothing.
    ''' </summary>
    Protected Overridable Sub OnNonClientAreaPaint(ByVal e As NonClientPaintEventArgs)
        Dim form As Form = Control.FromHandle(Me._HwndParent)
        If Not form Is Nothing AndAlso form.FormBorderStyle = FormBorderStyle.None Then
            Return
        End If
        Dim frameBounds = e.Bounds


        DrawUtil.DrawImage(e.Graphics, Me.FrameCaption.Image, Me.FrameCaption.Count, Math.Min(Me.FrameCaption.Count, 1), Me.FrameCaption.stretchMargins, New Rectangle(frameBounds.Left, frameBounds.Top, frameBounds.Width, 30))
        DrawUtil.DrawImage(e.Graphics, Me.FrameLeft.Image, Me.FrameLeft.Count, Math.Min(Me.FrameLeft.Count, 1), Me.FrameLeft.stretchMargins, New Rectangle(frameBounds.Left, frameBounds.Top + 30, 3, frameBounds.Height - 30))
        DrawUtil.DrawImage(e.Graphics, Me.FrameBottom.Image, Me.FrameBottom.Count, Math.Min(Me.FrameBottom.Count, 1), Me.FrameBottom.stretchMargins, New Rectangle(frameBounds.Left + 3, frameBounds.Bottom - 3, frameBounds.Width, 3))
        DrawUtil.DrawImage(e.Graphics, Me.FrameRight.Image, Me.FrameRight.Count, Math.Min(Me.FrameRight.Count, 1), Me.FrameRight.stretchMargins, New Rectangle(frameBounds.Right - 3, frameBounds.Top + 30, 3, frameBounds.Height - 30))


        ' Button rectangles sit 5 pixels below the top and are sized from MinButton's frame width
        ' w = Image.Width / Count. With Right 400 and a 75-pixel strip of 3 frames, w is 25:
        ' minimize starts at x 316, maximize at 343 and close at 370, leaving 2-pixel gaps. CInt
        ' rounds halves to even.
        If Not form Is Nothing Then

            ' Without a control box, all three rectangles get zero size, so nothing is drawn in
            ' them and no hit test matches them.
            If Not form.ControlBox Then
                Me.recMin = New System.Drawing.Rectangle(CInt(frameBounds.Right - 9 - (3 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, 0, 0)
                Me.recMax = New System.Drawing.Rectangle(CInt(frameBounds.Right - 7 - (2 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, 0, 0)
                Me.recCls = New System.Drawing.Rectangle(CInt(frameBounds.Right - 5 - (MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, 0, 0)
            Else
                ' A hidden minimize box or a tool-window border gives the minimize rectangle zero
                ' size; maximize follows the same rule below, while close is sized whenever the
                ' control box is shown.
                If (Not form.MinimizeBox OrElse form.FormBorderStyle = FormBorderStyle.FixedToolWindow) OrElse form.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
                    Me.recMin = New System.Drawing.Rectangle(CInt(frameBounds.Right - 9 - (3 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, 0, 0)
                Else
                    Me.recMin = New System.Drawing.Rectangle(CInt(frameBounds.Right - 9 - (3 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
                End If

                If (Not form.MaximizeBox OrElse form.FormBorderStyle = FormBorderStyle.FixedToolWindow) OrElse form.FormBorderStyle = FormBorderStyle.SizableToolWindow Then
                    Me.recMax = New System.Drawing.Rectangle(CInt(frameBounds.Right - 7 - (2 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, 0, 0)
                Else
                    Me.recMax = New System.Drawing.Rectangle(CInt(frameBounds.Right - 7 - (2 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
                End If

                Me.recCls = New System.Drawing.Rectangle(CInt(frameBounds.Right - 5 - (MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
            End If
        Else
            ' With no managed Form behind the handle, all three buttons are laid out at full size.
            Me.recMin = New System.Drawing.Rectangle(CInt(frameBounds.Right - 9 - (3 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
            Me.recMax = New System.Drawing.Rectangle(CInt(frameBounds.Right - 7 - (2 * MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
            Me.recCls = New System.Drawing.Rectangle(CInt(frameBounds.Right - 5 - (MinButton.Image.Width / MinButton.Count)), frameBounds.Top + 5, CInt(MinButton.Image.Width / MinButton.Count), MinButton.Image.Height)
        End If

        DrawUtil.DrawImage(e.Graphics, Me.MinButton.Image, Me.MinButton.Count, Math.Min(Me.MinButton.Count, 1), Me.MinButton.stretchMargins, Me.recMin)
        DrawUtil.DrawImage(e.Graphics, Me.MaxButton.Image, Me.MaxButton.Count, Math.Min(Me.MaxButton.Count, 1), Me.MaxButton.stretchMargins, Me.recMax)
        DrawUtil.DrawImage(e.Graphics, Me.CloseButton.Image, Me.CloseButton.Count, Math.Min(Me.CloseButton.Count, 1), Me.CloseButton.stretchMargins, Me.recCls)

        ' Each button's live state comes from the cursor position and leftKeyPressed: pressed if
        ' the primary button is down over it, hovered if the cursor is merely over it. DrawButton
        ' draws on the window DC, not into e.Graphics.
        Dim cursorPos = Me.ScreenToWindow(Cursor.Position)

        If Me.recCls.Contains(cursorPos.X, cursorPos.Y) Then
            If (leftKeyPressed()) Then

                Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.preesed)
            Else
                Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.over)
            End If
        Else
            Me.DrawButton(ThisCaptionButton.CloseButton, ThisCaptionButtonState.normal)
        End If

        If Me.recMax.Contains(cursorPos.X, cursorPos.Y) Then
            If (leftKeyPressed()) Then
                Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.preesed)
            Else
                Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.over)
            End If


        Else
            Me.DrawButton(ThisCaptionButton.MaxButton, ThisCaptionButtonState.normal)
        End If

        If Me.recMin.Contains(cursorPos.X, cursorPos.Y) Then
            If (leftKeyPressed()) Then
                Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.preesed)
            Else
                Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.over)
            End If


        Else
            Me.DrawButton(ThisCaptionButton.MinButton, ThisCaptionButtonState.normal)
        End If


        ' Draw the icon and the caption text
        Me.DrawIcon(e.Graphics, Me._HwndParent, frameBounds)
        ' DrawTitle relies on recIcon, which DrawIcon has just refreshed, and on recMin from the
        ' layout above.
        Me.DrawTitle(e.Graphics, frameBounds)
    End Sub

    ''' <summary>
    ''' RDW_UPDATENOW makes the repaint happen before RedrawWindow returns, and RDW_FRAME includes
    ''' the non-client area, so each call repaints the whole skinned frame synchronously.
    ''' </summary>
    Protected Sub InvalidWindow(ByVal _hwndparent As IntPtr)
        ' RDW_INVALIDATE Or RDW_ERASE Or RDW_UPDATENOW Or RDW_FRAME
        DrawUtil.RedrawWindow(_hwndparent, IntPtr.Zero, IntPtr.Zero, 1285)
    End Sub

    ''' <summary>
    ''' Places the small icon 6 pixels in and 8 pixels down from the frame's corner, at the system
    ''' small-icon size. It stores that rectangle in recIcon for the HTSYSMENU test even when no
    ''' icon is drawn. The icon is requested from the window with WM_GETICON, and a window without
    ''' one draws nothing.
    ''' </summary>
    Protected Sub DrawIcon(ByVal g As Graphics, ByVal hWnd As IntPtr, ByVal bounds As Rectangle)
        Dim hIcon As IntPtr = IntPtr.Zero
        ' calculate the icon rectangle.
        Dim _recWindowIcon = New Rectangle(bounds.Left + 4 + 2, bounds.Top + 4 + 4, SystemInformation.SmallIconSize.Width, SystemInformation.SmallIconSize.Height)

        ' external change detection.
        If recIcon <> _recWindowIcon Then
            recIcon = _recWindowIcon
        End If

        hIcon = DrawUtil.SendMessage(hWnd, &H7F, 0, 0) ' WM_GETICON, ICON_SMALL

        If hIcon.Equals(IntPtr.Zero) Then
            Return
        End If

        Dim ico As Icon = Icon.FromHandle(hIcon)

        If ico.Width = 0 Or ico.Height = 0 Then

            Return
        End If


        If Not (ico Is Nothing) Then

            g.DrawIcon(ico, _recWindowIcon)
        End If
    End Sub



    ''' <summary>
    ''' Draws the caption text between the icon and the minimize button. A window whose WM_GETICON
    ''' answer is zero draws no title at all, since the icon height is needed for placement. With
    ''' BorderSize 1, CaptionHeight 23 and a 16-pixel icon, titleLeft is (24 − 16) / 2 = 4 and the
    ''' text starts at x 24, running to 4 pixels before recMin.
    ''' </summary>
    Protected Sub DrawTitle(ByVal g As Graphics, ByVal bounds As Rectangle)
        Dim hIcon As IntPtr = IntPtr.Zero
        ' calculate the icon rectangle.
        Dim _recWindowIcon = New Rectangle(bounds.Left + 4 + 2, bounds.Top + 4 + 4, SystemInformation.SmallIconSize.Width, SystemInformation.SmallIconSize.Height)

        ' external change detection.
        If recIcon <> _recWindowIcon Then
            recIcon = _recWindowIcon
        End If

        hIcon = DrawUtil.SendMessage(Me._HwndParent, &H7F, 0, 0) ' WM_GETICON, ICON_SMALL

        If hIcon.Equals(IntPtr.Zero) Then
            Return
        End If

        Dim ico As Icon = Icon.FromHandle(hIcon)

        ' Draw the caption text

        Dim _recWindowTitle As Rectangle
        _recWindowTitle = New Rectangle()

        Dim captionRect As New Rectangle(SystemInformation.BorderSize.Width, SystemInformation.BorderSize.Height, recMin.Left - SystemInformation.BorderSize.Width, SystemInformation.CaptionHeight)
        Dim titleLeft As Integer = CInt((captionRect.Bottom - ico.Height) / 2)

        _recWindowTitle.X = titleLeft + If((ico.Height > 0), ico.Height + 4, 0)

        _recWindowTitle.Width = recMin.Left - 4 - _recWindowTitle.X
        ' Centred vertically on the icon rectangle: with recIcon at y 8, height 16 and a 16-pixel
        ' icon, Y is 8.
        _recWindowTitle.Y = CInt(recIcon.Top + (recIcon.Height - ico.Height) / 2)
        _recWindowTitle.Height = SystemInformation.SmallIconSize.Height


        Dim sf = New StringFormat()
        With sf

            .HotkeyPrefix = Drawing.Text.HotkeyPrefix.None

            .FormatFlags = StringFormatFlags.NoWrap
            .Alignment = StringAlignment.Near
            .LineAlignment = StringAlignment.Center
        End With

        ' ActiveCaptionText is used whether or not the window is active.
        Dim brush As Brush = New SolidBrush(SystemColors.ActiveCaptionText)

        ' draw the window title, read from the window, which also serves one that no Form
        ' stands behind
        Dim title As New System.Text.StringBuilder(65535)
        ' GetWindowText fills up to 65535 characters; NoWrap keeps the title on one line, and
        ' DrawString clips it at the rectangle.
        DrawUtil.GetWindowText(Me._HwndParent, title, 65535)
        g.DrawString(title.ToString(), SystemFonts.CaptionFont, brush, _recWindowTitle, sf)

        ' Dispose of the allocated resources
        brush.Dispose()
        sf.Dispose()
    End Sub


    ''' <summary>
    ''' x2 and y2 are a width and a height, not a second corner; they are added to x and y to give
    ''' right and bottom.
    ''' </summary>
    Private Function calculateframesize(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As DrawUtil.RECT
        Return New DrawUtil.RECT(x, y, x + x2, y + y2)
    End Function

    ''' <summary>
    ''' Turns tracking on once and sends the request. The request structure is built on first use
    ''' and then reused, with hwndTrack taken from this NativeWindow's Handle.
    ''' </summary>
    Private Sub HookMouseEvent()
        If Not Me.trakingMouse Then
            Me.trakingMouse = True

            If Me.trackMouseEventInfo Is Nothing Then
                Me.trackMouseEventInfo = New DrawUtil.TRACKMOUSEEVENT()
                Me.trackMouseEventInfo.dwFlags = 19 ' TME_NONCLIENT Or TME_LEAVE Or TME_HOVER
                Me.trackMouseEventInfo.hwndTrack = Me.Handle
            End If

            DrawUtil.TrackMouseEvent2(Me.trackMouseEventInfo)
        End If
    End Sub

    ''' <summary>
    ''' Only clears the flag; OnNonClientMouseLeave then ignores leave notifications until
    ''' HookMouseEvent runs again.
    ''' </summary>
    Private Sub UnhookMouseEvent()
        ' dont really unhook, just allow the user the chance to rehook
        ' if they want it back.

        Me.trakingMouse = False
    End Sub

    ''' <summary>
    ''' Selects which caption button's image and rectangle DrawButton and DepressButton use.
    ''' </summary>
    Protected Enum ThisCaptionButton
        MinButton = 0
        MaxButton = 1
        CloseButton = 2
        RestoreButton = 3
    End Enum


    ''' <summary>
    ''' The values are not image frames: DrawButton maps preesed to frame 4, normal to frame 1 and
    ''' over to frame 2.
    ''' </summary>
    Protected Enum ThisCaptionButtonState
        preesed = 0
        normal = 1
        over = 2
    End Enum

    ''' <summary>
    ''' Data for OnNonClientAreaPaint: a Graphics over the memory bitmap, the window rectangle at
    ''' origin 0,0, and the clip region built from WM_NCPAINT's wParam, or Nothing when it covered
    ''' the whole window. PaintNonClientArea disposes the Graphics and the region after the call, so
    ''' handlers must not keep them.
    ''' </summary>
    Public Class NonClientPaintEventArgs
        Inherits EventArgs
        Public Sub New(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal clipRegion As Region)
            _graphics = g
            _bounds = bounds
            _clipRegion = clipRegion
        End Sub

        Public ReadOnly Property Bounds() As Rectangle
            Get
                Return _bounds
            End Get
        End Property
        Public ReadOnly Property ClipRegion() As Region
            Get
                Return _clipRegion
            End Get
        End Property
        Public ReadOnly Property Graphics() As Graphics
            Get
                Return _graphics
            End Get
        End Property
        Private _bounds As Rectangle
        Private _clipRegion As Region
        Private _graphics As Graphics
    End Class

    ''' <summary>
    ''' Mouse arguments with the WM_NC* hit-test code and a Handled flag; WmNCLButtonDown skips
    ''' DefWndProc when a handler sets Handled.
    ''' </summary>
    Public Class NonClientMouseEventArgs
        Inherits MouseEventArgs
        Public Sub New(ByVal button As MouseButtons, ByVal clicks As Integer, ByVal x As Integer, ByVal y As Integer, ByVal delta As Integer, ByVal hitTest As Integer)
            MyBase.New(button, clicks, x, y, delta)
            _hitTest = hitTest
        End Sub
        Public Property HitTest() As Integer
            Get
                Return _hitTest
            End Get
            Set(ByVal Value As Integer)
                _hitTest = Value
            End Set
        End Property
        Public Property Handled() As Boolean
            Get
                Return _handled
            End Get
            Set(ByVal Value As Boolean)
                _handled = Value
            End Set
        End Property

        Private _hitTest As Integer
        Private _handled As Boolean
    End Class

    ''' <summary>
    ''' ToolStrip renderer with two modes. The image constructor leaves all three colors as
    ''' Color.Empty, which selects image mode, where frames of the button strip are drawn by item
    ''' state. A renderer built from colors uses gradients as long as none of the three is
    ''' Color.Empty.
    ''' </summary>
    Public Class clsDisMainMenuRender
        Inherits ToolStripProfessionalRenderer

        Private m_color1 As Color
        Private m_color2 As Color
        Private m_colorMid As Color
        Private m_ButtonImage As CButtonImage

        Public Sub New(ByVal color1 As Color, ByVal colorMid As Color, ByVal color2 As Color)
            m_color1 = color1
            m_color2 = color2
            m_colorMid = colorMid
        End Sub

        Public Sub New(ByVal CButtonImage As CButtonImage)
            m_ButtonImage = CButtonImage
        End Sub

        ''' <summary>
        ''' Clamps val into lower..upper before narrowing to Byte, so CByte never overflows: 306
        ''' becomes 255 and −5 becomes 0.
        ''' </summary>
        Private Function valueInLimitsByte(ByVal val As Integer, ByVal lower As Byte, ByVal upper As Byte) As Byte
            If val < lower Then
                val = lower
            ElseIf val > upper Then
                val = upper
            End If
            Return CByte(val)
        End Function

        ''' <summary>
        ''' Scales R, G and B by pct percent and clamps each to 0–255, keeping alpha. Example: (200,
        ''' 100, 50) at 120 gives (240, 120, 60); at 150 it gives (255, 150, 75).
        ''' </summary>
        Private Function scaleColorPct(ByVal c As Color, ByVal pct As Integer) As System.Drawing.Color
            Dim pctFloat As Double = pct / 100

            Dim r As Byte = valueInLimitsByte(CInt(c.R * pctFloat), 0, Byte.MaxValue)
            Dim g As Byte = valueInLimitsByte(CInt(c.G * pctFloat), 0, Byte.MaxValue)
            Dim b As Byte = valueInLimitsByte(CInt(c.B * pctFloat), 0, Byte.MaxValue)

            Return Color.FromArgb(c.A, r, g, b)
        End Function
        ''' <summary>
        ''' Shared by every item background override; image mode picks a strip frame by state, and
        ''' gradient mode blends the three colors scaled by state.
        ''' </summary>
        Protected Overrides Sub OnRenderButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
            ' paint background for button if moused over, pushed, checked, focused, etc

            If m_color1.Equals(Color.Empty) Or m_color2.Equals(Color.Empty) Or m_colorMid.Equals(Color.Empty) Then

                ' ToolStripButtons are painted within their ContentRectangle; other items over
                ' their whole size from 0,0.
                Dim buttonBounds As Rectangle
                If TypeOf e.Item Is ToolStripButton Then
                    buttonBounds = e.Item.ContentRectangle


                Else
                    buttonBounds = New Rectangle(0, 0, e.Item.Bounds.Width, e.Item.Bounds.Height)

                End If

                If e.Item.Enabled Then
                    ' Selected is tested before Pressed, so an item that is both selected and
                    ' pressed shows frame 2; disabled items show frame 4.
                    If e.Item.Selected Then
                        DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 2), m_ButtonImage.stretchMargins, buttonBounds)

                    ElseIf e.Item.Pressed Then
                        DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 3), m_ButtonImage.stretchMargins, buttonBounds)

                    Else
                        DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 1), m_ButtonImage.stretchMargins, buttonBounds)

                    End If
                Else
                    DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 4), m_ButtonImage.stretchMargins, buttonBounds)
                End If
            Else


                Dim cb As New ColorBlend()
                Dim positions() As Single = {0.0F, 0.5F, 1.0F}
                cb.Positions = positions
                Dim baseColors() As Color
                Dim buttonBounds As Rectangle
                If TypeOf e.Item Is ToolStripButton Then
                    buttonBounds = e.Item.ContentRectangle


                Else
                    buttonBounds = New Rectangle(0, 0, e.Item.Bounds.Width, e.Item.Bounds.Height)

                End If
                ' Pressed items darken the colors to 80 percent and selected ones brighten them to
                ' 120 percent. An item whose BackColor is ControlLight and which is neither
                ' pressed nor selected gets a flat fill of its own back color.
                If e.Item.BackColor = SystemColors.ControlLight OrElse e.Item.Pressed OrElse e.Item.Selected Then
                    Dim color1 As Color, color2 As Color, colorMid As Color

                    If e.Item.Pressed Then
                        color1 = scaleColorPct(m_color1, 80)
                        color2 = scaleColorPct(m_color2, 80)
                        colorMid = scaleColorPct(m_colorMid, 80)
                        baseColors = New Color() {color1, colorMid, color2}
                    ElseIf e.Item.Selected Then
                        color1 = scaleColorPct(m_color1, 120)
                        color2 = scaleColorPct(m_color2, 120)
                        colorMid = scaleColorPct(m_colorMid, 120)
                        baseColors = New Color() {color1, colorMid, color2}
                    Else
                        color1 = e.Item.BackColor
                        color2 = e.Item.BackColor
                        ' Both ends are the back color, so the three stops give a solid fill.
                        baseColors = New Color() {color1, color1, color2}
                    End If
                    cb.Colors = baseColors

                    Using lgBrush As New LinearGradientBrush(buttonBounds, color1, color2, (If(e.ToolStrip.Orientation = Orientation.Vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal)))
                        lgBrush.InterpolationColors = cb
                        e.Graphics.FillRectangle(lgBrush, buttonBounds)
                    End Using
                Else

                    ' otherwise, a very light gradient over the item's own back color
                    Using sb As New SolidBrush(e.Item.BackColor)
                        ' Otherwise the back color is laid down first, and a gradient of the
                        ' colors scaled to 150 percent is painted over it; with opaque colors the
                        ' gradient covers the whole fill.
                        e.Graphics.FillRectangle(sb, buttonBounds)
                    End Using


                    Dim color1 As Color, color2 As Color, colorMid As Color
                    color1 = scaleColorPct(m_color1, 150)
                    color2 = scaleColorPct(m_color2, 150)
                    colorMid = scaleColorPct(m_colorMid, 150)
                    baseColors = New Color() {color1, colorMid, color2}

                    cb.Colors = baseColors


                    Using lgBrush As New LinearGradientBrush(buttonBounds, color1, color2, (If(e.ToolStrip.Orientation = Orientation.Vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal)))
                        lgBrush.InterpolationColors = cb
                        e.Graphics.FillRectangle(lgBrush, buttonBounds)
                    End Using
                End If

                ' Every gradient-mode item gets a 1-pixel outline in the middle color.
                Using pen As New Pen(m_colorMid)
                    e.Graphics.DrawRectangle(pen, buttonBounds)
                End Using

            End If

        End Sub


        ''' <summary>
        ''' Item, menu item and overflow backgrounds all route to OnRenderButtonBackground, so every
        ''' item kind shares the same look.
        ''' </summary>
        Protected Overrides Sub OnRenderItemBackground(ByVal e As ToolStripItemRenderEventArgs)
            OnRenderButtonBackground(e)
        End Sub

        Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
            OnRenderItemBackground(e)
        End Sub

        Protected Overrides Sub OnRenderOverflowButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
            OnRenderItemBackground(e)
        End Sub

        ''' <summary>
        ''' In image mode the panel shows frame 4 of the button strip. Otherwise it gets a
        ''' three-stop gradient, horizontal for panels docked left or right and vertical in every
        ''' other case.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripPanelBackground(ByVal e As ToolStripPanelRenderEventArgs)
            If m_color1.Equals(Color.Empty) Or m_color2.Equals(Color.Empty) Or m_colorMid.Equals(Color.Empty) Then

                Dim baseRect As Rectangle = New Rectangle(Point.Empty, e.ToolStripPanel.Size)

                DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 4), m_ButtonImage.stretchMargins, baseRect)

            Else
                Dim baseRect As Rectangle = New Rectangle(Point.Empty, e.ToolStripPanel.Size)
                Dim gradientMode As LinearGradientMode
                Dim baseColors() As Color = {m_color1, m_colorMid, m_color2}

                Dim positions() As Single = {0.0F, 0.5F, 1.0F}

                Dim cb As New ColorBlend()
                Dim g As Graphics = e.Graphics
                gradientMode = If(e.ToolStripPanel.Dock = DockStyle.Left OrElse e.ToolStripPanel.Dock = DockStyle.Right, LinearGradientMode.Horizontal, LinearGradientMode.Vertical)
                Dim lgBrush As LinearGradientBrush = New LinearGradientBrush(baseRect, m_color1, m_color2, gradientMode)

                cb.Colors = baseColors
                cb.Positions = positions
                lgBrush.InterpolationColors = cb

                g.FillRectangle(lgBrush, baseRect)
                lgBrush.Dispose()
            End If

        End Sub

        ''' <summary>
        ''' Lets the professional renderer paint first, then covers AffectedBounds with frame 4 or a
        ''' gradient.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
            MyBase.OnRenderToolStripBackground(e)
            If m_color1.Equals(Color.Empty) Or m_color2.Equals(Color.Empty) Or m_colorMid.Equals(Color.Empty) Then

                Dim baseRect As Rectangle = e.AffectedBounds
                DrawUtil.DrawImage(e.Graphics, m_ButtonImage.Image, m_ButtonImage.Count, Math.Min(m_ButtonImage.Count, 4), m_ButtonImage.stretchMargins, baseRect)
            Else
                Dim baseRect As Rectangle = e.AffectedBounds
                Dim gradientMode As LinearGradientMode
                ' Only m_color1 and m_colorMid form the blend; InterpolationColors replaces the
                ' end colors given to the brush constructor, so m_color2 does not appear.
                Dim baseColors() As Color = {m_color1, m_colorMid}

                Dim positions() As Single = {0.0F, 1.0F}

                Dim cb As New ColorBlend()
                Dim g As Graphics = e.Graphics
                gradientMode = If(e.ToolStrip.Dock = DockStyle.Left OrElse e.ToolStrip.Dock = DockStyle.Right, LinearGradientMode.Horizontal, LinearGradientMode.Vertical)
                Dim lgBrush As LinearGradientBrush = New LinearGradientBrush(baseRect, m_color1, m_color2, gradientMode)

                cb.Colors = baseColors
                cb.Positions = positions
                lgBrush.InterpolationColors = cb

                g.FillRectangle(lgBrush, baseRect)
                lgBrush.Dispose()
                ' The 2-pixel pen is centred on the bounds, so half of it falls outside
                ' AffectedBounds.
                Using pen As New Pen(m_colorMid, 2)
                    g.DrawRectangle(pen, baseRect)
                End Using
            End If

        End Sub
    End Class

End Class
