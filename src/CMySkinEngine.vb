''' <summary>
''' Skins an application's windows through a CBT hook and a MyControlEngine. SkinFile must be set
''' before StartEngine or ApplySkin, because both copy it into the engine. StartEngine subscribes to
''' the hook's WindowCreated and WindowActivated events and then installs the hook. Newly created
''' Button and ComboBox windows get CDialogButton or CDialogComboBox wrappers kept in dictionaries
''' keyed by window handle, and activated forms and dialogs are sent to the engine's form-skinning
''' calls. EndEngine or Dispose uninstalls the hook.
''' </summary>
Public Class CMySkinEngine
    Implements IDisposable
    Private clsCBT As New CWin32CBTHook
    Private myEngine As New MyControlEngine
    Private strSkinFile As String = String.Empty
    Private _ODialogButton As New Dictionary(Of IntPtr, CDialogButton)
    Private _ODialogComboBox As New Dictionary(Of IntPtr, CDialogComboBox)
#Region "I.Initial"
    ''' <summary>
    ''' 設定/讀取 SkinFile 位置
    ''' </summary>
    Public Property SkinFile() As String
        Get
            Return strSkinFile
        End Get
        Set(ByVal value As String)
            strSkinFile = value
        End Set
    End Property
#End Region
#Region "II.Function"
    ''' <summary>
    '''  此函數為提供給使用者，當使用者呼叫此函數後，一方面載入我的控件換膚引擎
    '''  另一方面辨會以WH_CBT掛勾全域的 視窗產生訊息(WindowCreated) 用來換掉表單上的 Button 與 ComboBox
    ''' </summary>
    Public Sub StartEngine()
        myEngine.SkinFile = SkinFile
        AddHandler clsCBT.WindowCreated, AddressOf WindowCreated
        AddHandler clsCBT.WindowActivated, AddressOf WindowActivated
        clsCBT.InstallHook()
    End Sub
    ''' <summary>
    '''  此函數為提供給使用者，會換掉所有的表單包括，MDI表單，Dialog表單(靜態產生)，Dialog表單(動態產生)
    ''' </summary>
    ''' <remarks>這個函數會掃過整個程式所有表單與換掉所有表單</remarks>
    Public Sub ApplySkin()
        myEngine.SkinFile = SkinFile
        myEngine.ApplySkin()
    End Sub
#End Region
#Region "III.PrivateFunction"
    ''' <summary>
    '''  此事件為 WH_CBT 連結解決當視窗建立時，利用此事件掛上我自己的換膚程式
    ''' </summary>
    Private Sub WindowActivated(ByVal sender As Object, ByVal e As CWin32CBTHook.CbtEventArgs)
        ' FromHandle returns Nothing for windows that no .NET control owns, so native dialogs skip
        ' this block and are handled only by the class-name check below.
        Dim formChild As Control = Control.FromHandle(e.Handle)
        If formChild IsNot Nothing Then
            If TypeOf formChild Is Form Then
                If CType(formChild, Form).IsMdiContainer = True Then
                    myEngine.SkinMdiForm(e.Handle)
                Else
                    myEngine.SkinForm(e.Handle, False)
                End If
            End If
        End If
        ' "#32770" is the Win32 dialog window class, which covers dialogs created outside Windows
        ' Forms.
        If e.ClassName = "#32770" Then
            myEngine.SkinForm(e.Handle, e.IsDialogWindow)
        End If
    End Sub
    Private Sub WindowCreated(ByVal sender As Object, ByVal e As CWin32CBTHook.CbtEventArgs)
        ' Both sides are lowercased, so the class-name match ignores case.
        If e.ClassName.ToLower = "Button".ToLower Then
            ' Skin images are loaded lazily, on the first Button created before they exist.
            If myEngine.ButtonImage Is Nothing Then
                myEngine.LoadSkinImage()
            End If
            ' An exception while wrapping the window is discarded, so that window is simply left
            ' unskinned and the hook callback does not fail.
            Try
                ' A handle already present belonged to a window since destroyed, whose wrapper is
                ' replaced.
                _ODialogButton(e.Handle) = New CDialogButton(e.Handle, myEngine.ButtonImage)
            Catch ex As Exception
            End Try
        ElseIf e.ClassName.ToLower = "ComboBox".ToLower Then
            ' Both images are required, so a reload happens when either one is missing.
            If myEngine.ComboBoxImage Is Nothing Or myEngine.ComboBoxArrowImage Is Nothing Then
                myEngine.LoadSkinImage()
            End If
            Try
                _ODialogComboBox(e.Handle) = New CDialogComboBox(e.Handle, myEngine.ComboBoxImage, myEngine.ComboBoxArrowImage)
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
    ''' <summary>
    '''  此事件為 WH_CBT 連結解決
    ''' </summary>
    Sub EndEngine()
        If clsCBT IsNot Nothing Then
            clsCBT.UnInstallHook()
        End If
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 偵測多餘的呼叫

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated Dispose calls do nothing after the first.
        If Not Me.disposedValue Then
            If disposing Then
                If clsCBT IsNot Nothing Then
                    clsCBT.UnInstallHook()
                End If
            End If
            ' The hook reference is cleared even when disposing is False, and in that case it is
            ' not uninstalled. After this, EndEngine's null check skips the uninstall.
            clsCBT = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個程式碼，在上述的 Dispose(ByVal disposing As Boolean) 中放置清除程式碼。
        Dispose(True)
        ' Cleanup already ran, so the finalizer is not needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
