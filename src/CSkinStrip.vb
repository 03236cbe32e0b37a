Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' What the button, check box, combo box, date picker and close button strips share with their
''' siblings such as CMinButton: Image, Count and stretchMargins, saved to XML through the
''' surrogate properties.
''' </summary>
Public MustInherit Class CSkinStrip
    Private _image As Bitmap
    Private _stretchMargins As Padding
    Private intCount As Integer

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' m_img must be a Bitmap at run time, or the assignment to Image throws.
    ''' </summary>
    Protected Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        Image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    <XmlIgnore()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            intCount = value
        End Set
    End Property

    ''' <summary>
    ''' Zero writes no attribute, and a missing or empty attribute reads back as 0.
    ''' </summary>
    <XmlAttribute("Count"), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Property Count_XmlSurrogate() As String
        Get
            If Me.Count = 0 Then Return Nothing
            Return TypeDescriptor.GetConverter(GetType(Integer)).ConvertToInvariantString(Me.Count)
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                Me.Count = 0
            Else
                Me.Count = CType(TypeDescriptor.GetConverter(GetType(Integer)).ConvertFromInvariantString(Value), Integer)
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            _stretchMargins = value
        End Set
    End Property

    ''' <summary>
    ''' Empty margins write no attribute. Invariant text reads back the same under any regional
    ''' settings.
    ''' </summary>
    <XmlAttribute("stretchMargins"), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            If Me.stretchMargins = Padding.Empty Then Return Nothing
            Return TypeDescriptor.GetConverter(GetType(Padding)).ConvertToInvariantString(Me.stretchMargins)
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                Me.stretchMargins = Padding.Empty
            Else
                Me.stretchMargins = CType(TypeDescriptor.GetConverter(GetType(Padding)).ConvertFromInvariantString(Value), Padding)
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            _image = value
        End Set
    End Property

    ''' <summary>
    ''' The bitmap travels as encoded image bytes, which XmlSerializer writes as base64.
    ''' </summary>
    <XmlElement("image"), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Me.Image Is Nothing Then Return Nothing
            Return DirectCast(TypeDescriptor.GetConverter(Me.Image.GetType).ConvertTo(Me.Image, GetType(Byte())), Byte())
        End Get
        Set(ByVal value As Byte())
            If value Is Nothing Then
                Me.Image = Nothing
            Else
                ' The stream stays open because a Bitmap built from a stream needs it for the
                ' bitmap's lifetime.
                Me.Image = New Bitmap(New IO.MemoryStream(value))
            End If
        End Set
    End Property
End Class
