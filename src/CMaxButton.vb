' Holds a button image, its stretch margins and a count, and maps each value onto an XML-friendly
' surrogate. The real properties are marked XmlIgnore, so XmlSerializer goes only through the
' surrogate properties. Those surrogates are hidden from the designer and IntelliSense. Integers
' and margins become invariant-culture strings, and the bitmap becomes a byte array. A value equal
' to its default is returned as Nothing so the attribute or element is omitted. Deserializing
' restores that default.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Drawing.Imaging

''' <summary>
''' Image settings saved to XML through surrogate properties.
''' </summary>
Public Class CMaxButton
    Private _stretchMargins As Padding
    Private _image As Bitmap
    Private intCount As Integer

    ''' <summary>
    ''' The Image argument lands in a Bitmap field through an implicit narrowing conversion, so a
    ''' non-Bitmap image throws InvalidCastException here.
    ''' </summary>
    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        _image = m_img
        Me._stretchMargins = m_stretchMargins
    End Sub
    Sub New()

    End Sub

    <XmlIgnore()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            If intCount <> value Then
                intCount = value
            End If
        End Set
    End Property
    <XmlAttribute("Count"), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Zero is treated as "not set": the getter returns Nothing, and XmlSerializer writes
            ' no attribute for a null string.
            If (Me.Count <> 0) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return tc.ConvertToInvariantString(Me.Count)
            End If

            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' Converting with the invariant culture keeps the round trip exact; Count = 3
                ' saves as "3" and loads back as 3.
                Me.Count = CType(tc.ConvertFromInvariantString(Value), Integer)
            Else
                Me.Count = 0
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            If _stretchMargins <> value Then
                _stretchMargins = value
            End If
        End Set
    End Property
    <XmlAttribute("stretchMargins"), Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Padding.Empty has all four sides zero; any nonzero side, as in a Padding with Left
            ' and Right set to 4, causes the margins to be written.
            If Me.stretchMargins <> Padding.Empty Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return tc.ConvertToInvariantString(Me.stretchMargins)
            End If

            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' The string produced by the Padding converter on save is parsed back here by the
                ' same converter; malformed text throws.
                Me.stretchMargins = CType(tc.ConvertFromInvariantString(Value), Padding)
            Else
                Me.stretchMargins = Padding.Empty
            End If
        End Set
    End Property


    <XmlIgnore()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            If _image IsNot value Then
                _image = value
            End If
        End Set
    End Property
    <Browsable(False), XmlElement("image"), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Me.Image IsNot Nothing Then
                ' The image is saved through its type converter as an encoded byte array, which
                ' the serializer emits as base64.
                Dim cv As TypeConverter = TypeDescriptor.GetConverter(Me.Image.GetType)
                Return DirectCast(cv.ConvertTo(Me.Image, GetType(Byte())), Byte())
            End If
            Return Nothing
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The stream stays open on purpose, since the new Bitmap may read from it for as
                ' long as it is in use.
                Me.Image = New Bitmap(New IO.MemoryStream(value))
            Else
                Me.Image = Nothing
            End If
        End Set
    End Property
End Class
