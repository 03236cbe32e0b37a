Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MyControlEngine.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property button_checkbox_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_checkbox_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property button_pushbutton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_pushbutton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property button_radiobutton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_radiobutton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Combobox_DropDownButton_GreenMac_DEEPGREEN_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Combobox_DropDownButton_GreenMac_DEEPGREEN_arrow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Combobox_DropDownButton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Combobox_DropDownButton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Header_HeaderItem_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Header_HeaderItem_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Progress_Bar_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Progress_Bar_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Progress_Chunk_DiyGreen_GREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Progress_Chunk_DiyGreen_GREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Progress_Chunk_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Progress_Chunk_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ScrollBar_ArrowBtn_CoughDrop_CHERRY_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ScrollBar_ArrowBtn_CoughDrop_CHERRY_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Scrollbar_LowerTrackVert_CoughDrop_CHERRY_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Scrollbar_LowerTrackVert_CoughDrop_CHERRY_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Scrollbar_ThumbBtnVert_CoughDrop_CHERRY_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Scrollbar_ThumbBtnVert_CoughDrop_CHERRY_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property str1() As String
            Get
                Return ResourceManager.GetString("str1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Tab_Pane_Corona_CORONA12_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tab_Pane_Corona_CORONA12_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Tab_Pane_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tab_Pane_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Tab_TabItem_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tab_TabItem_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_Caption_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_Caption_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_Caption_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_Caption_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_CloseButton_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_CloseButton_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_CloseButton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_CloseButton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameBottom_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameBottom_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameBottom_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameBottom_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameLeft_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameLeft_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameLeft_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameLeft_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameRight_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameRight_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_FrameRight_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_FrameRight_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_MaxButton_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_MaxButton_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_MaxButton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_MaxButton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_MinButton_FlowerG_COLOR3_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_MinButton_FlowerG_COLOR3_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Window_MinButton_GreenMac_DEEPGREEN_image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_MinButton_GreenMac_DEEPGREEN_image", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
