Imports System.ComponentModel
Imports System.Xml.Serialization


Public Class CTabControlImage
    Private _image As Bitmap
    Private intCount As Integer
    Private _stretchMargins As Padding


    ''' <summary>
    ''' The Image argument is narrowed into a Bitmap field, so it must be a Bitmap or Nothing; the
    ''' object is stored by reference, not copied.
    ''' </summary>
    Public Sub New(ByVal m_img As System.Drawing.Image, ByVal m_stretchMargins As Padding)
        Me._image = m_img
        Me._stretchMargins = m_stretchMargins
    End Sub

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to create instances before it
    ''' calls the surrogate setters.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' 图片分行行状态数
    ''' 2->3,selecedIndex
    ''' 1->2,FocusedIndex
    ''' 0,unFocusedIndex
    ''' </summary>
    <XmlIgnore()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get

        Set(ByVal value As Integer)
            If intCount <> value Then intCount = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer reads and writes this hidden string instead of the XmlIgnore'd Count.
    ''' </summary>
    <XmlAttribute("Count"), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Public Property Count_XmlSurrogate() As String
        Get
            ' A zero count yields Nothing, so the Count attribute is left out; on reading, an
            ' absent attribute leaves the default 0. The invariant culture keeps the text
            ' locale-independent, e.g. 3 becomes "3".
            If Me.Count <> 0 Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return getConverter.ConvertToInvariantString(Me.Count)
            Else
                Return Nothing
            End If
        End Get

        Set(ByVal value As String)
            ' An empty attribute maps back to 0; text that is not an integer, such as "x", makes
            ' the converter throw.
            If Not String.IsNullOrEmpty(value) Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Me.Count = CInt(getConverter.ConvertFromInvariantString(value))
            Else
                Me.Count = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' 九方格填充边距
    ''' </summary>
    <XmlIgnore()> _
    Public Property stretchMargins As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            If _stretchMargins <> value Then
                _stretchMargins = value
            End If
        End Set
    End Property
    <XmlAttribute("stretchMargins"), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' The Padding converter writes Left, Top, Right, Bottom, so Padding(4, 8, 4, 8)
            ' becomes "4, 8, 4, 8"; margins of zero on every side are omitted.
            If Me.stretchMargins <> Padding.Empty Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return getConverter.ConvertToInvariantString(Me.stretchMargins)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' Parsing expects the same four comma-separated values that the getter writes.
                Me.stretchMargins = CType(getConverter.ConvertFromInvariantString(value), Padding)
            Else
                Me.stretchMargins = Padding.Empty
            End If
        End Set
    End Property
    ''' <summary>
    ''' 图片
    ''' </summary>
    <XmlIgnore()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            If _image IsNot value Then _image = value
        End Set
    End Property

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), XmlElement("image")> Public Property Image_XmlSurrogate() As Byte()
        Get
            If Me.Image IsNot Nothing Then
                ' The converter for the Bitmap's type encodes it into image-file bytes, which
                ' XmlSerializer writes as base64 text in the image element.
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(Image.GetType)
                Return CType(getConverter.ConvertTo(Me.Image, GetType(Byte())), Byte())
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The MemoryStream stays open because GDI+ may read from a Bitmap's source stream
                ' for the bitmap's whole lifetime; bytes that are not a valid image make the
                ' Bitmap constructor throw.
                Image = New Bitmap(New System.IO.MemoryStream(value))
            Else
                Image = Nothing
            End If
        End Set
    End Property

End Class
