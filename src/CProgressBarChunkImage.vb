' Holds one skin image together with its stretch margins and a Count, and lets XmlSerializer save
' and load all three. The typed Count, stretchMargins and Image properties are hidden from the
' serializer. Hidden surrogate properties stand in for them as a Count attribute, a stretchMargins
' attribute and an image element of bytes, each converted through a TypeDescriptor converter.
' Default values are written as nothing and read back as defaults, so a Count of 0 and empty
' margins round-trip by being left out.
Imports System.ComponentModel
Imports System.Xml.Serialization

Public Class CProgressBarChunkImage
    Private _image As Bitmap
    Private _stretchMargins As Padding
    ''' <summary>
    ''' 构造
    ''' </summary>
    ''' <param name="m_img">使用的图片</param>
    ''' <param name="m_stretchMargins">拉伸的边界</param>
    Public Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        _image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    ''' <summary>
    ''' XMLSerializer需要一个空的构造函数，不能使用设计器给类创建带参数的构造函数
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Count is the upper limit for the index passed to DrawUtil.DrawImage through Math.Min;
    ''' CProgressBar asks for index 1, so a Count of 0 makes that index 0.
    ''' </summary>
    Private intCount As Integer
    <Xml.Serialization.XmlIgnore()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            If intCount = value Then
                Exit Property
            End If
            intCount = value
        End Set
    End Property

    '用于生成 xml（反序列化）的属性
    <XmlAttribute("Count"), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), ComponentModel.Browsable(False)> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Nothing for an Integer is 0, so a Count of 0 writes no attribute, and loading
            ' without the attribute leaves Count at its default 0.
            If Me.Count = Nothing Then
                Return Nothing
            End If

            Dim m_Converter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(Integer))

            Return m_Converter.ConvertToInvariantString(Me.Count)
        End Get
        Set(ByVal value As String)
            ' A missing attribute never reaches this setter, and an empty one sets Count to 0.
            If String.IsNullOrEmpty(value) Then
                Me.Count = Nothing
            Else
                Dim m_Converter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(Integer))

                ' The invariant culture reads text such as "3" the same way on every locale; text
                ' that is not a number makes the converter throw while the XML is being read.
                Me.Count = m_Converter.ConvertFromInvariantString(value)
            End If
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            If _stretchMargins = value Then
                Exit Property
            End If
            _stretchMargins = value
        End Set
    End Property
    <XmlAttribute("stretchMargins"), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), ComponentModel.Browsable(False)> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Empty margins are left out, and a missing or empty attribute restores Padding.Empty,
            ' so they survive the round trip unchanged.
            If Me.stretchMargins = Padding.Empty Then
                Return Nothing
            End If

            Dim m_Converter = TypeDescriptor.GetConverter(GetType(Padding))

            Return m_Converter.ConvertToInvariantString(Me.stretchMargins)
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                Me.stretchMargins = Padding.Empty
            Else
                Dim m_Converter = TypeDescriptor.GetConverter(GetType(Padding))

                Me.stretchMargins = m_Converter.ConvertFromInvariantString(value)
            End If
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            ' The check is by reference, so assigning the same Bitmap instance does nothing, while
            ' a different instance with equal pixels replaces it.
            If _image Is value Then
                Exit Property
            End If
            _image = value
        End Set
    End Property

    <XmlElement("image"), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), ComponentModel.Browsable(False)> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Me.Image Is Nothing Then
                Return Nothing
            End If

            ' The converter for the image's runtime type encodes the bitmap into a byte array,
            ' which XmlSerializer writes as base64 text inside the image element.
            Dim m_Converter = TypeDescriptor.GetConverter(Me.Image.GetType())

            Return CType(m_Converter.ConvertTo(Me.Image, GetType(Byte())), Byte())
        End Get
        Set(ByVal value As Byte())
            If Not value Is Nothing Then
                ' The MemoryStream is not closed because a Bitmap loaded from a stream needs that
                ' stream for as long as the Bitmap lives.
                Me.Image = New Bitmap(New IO.MemoryStream(value))
            Else
                Me.Image = Nothing
            End If
        End Set
    End Property
End Class
