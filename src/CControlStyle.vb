Imports System.Xml
Imports System.ComponentModel
Imports System.Resources
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Drawing


#Region "FrameLeft Class"
''' <summary>
''' Holds one skin image and its stretch margins, saved to and loaded from XML through the string
''' and byte surrogate properties below. CFrameRight, CFrameCaption and CFrameBottom follow the same
''' pattern.
''' </summary>
Public Class CFrameLeft

    ''' <summary>
    ''' Padding is a structure, so after the parameterless constructor this field is all zero, which
    ''' equals Padding.Empty and is left out of the XML.
    ''' </summary>
    Private _stretchMargins As Padding
    ''' <summary>
    ''' Stays Nothing until one of the constructors, Image or Image_XmlSurrogate assigns it, and
    ''' Image_XmlSurrogate writes no element while it is Nothing.
    ''' </summary>
    Private _image As Bitmap
    ''' <summary>
    ''' Defaults to 0, the one value that Count_XmlSurrogate treats as absent.
    ''' </summary>
    Dim intCount As Integer

    ''' <summary>
    ''' m_img is narrowed to Bitmap on assignment, so passing an Image that is not a Bitmap throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub New(ByVal m_img As System.Drawing.Image, ByVal m_stretchMargins As System.Windows.Forms.Padding)
        ' Only the reference is stored, not a copy of the pixels, so disposing the caller's image
        ' afterwards also disposes the image this object holds.
        _image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor. This one leaves the image empty.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Property Count"
    ''' <summary>
    ''' Excluded from XML. Count_XmlSurrogate writes the value as the "Count" attribute instead.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            ' When the value is unchanged the assignment is skipped, but nothing else depends on
            ' that, so the result equals a plain assignment.
            If Me.intCount <> value Then Me.intCount = value
        End Set
    End Property
    ''' <summary>
    ''' Because of these two attributes, the property grid and IntelliSense hide this property.
    ''' XmlSerializer still uses it because it is public and read-write.
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Zero returns Nothing, so the attribute is left out of the XML. On load, a missing or
            ' empty attribute becomes 0 again, so the round trip holds.
            If Me.Count = 0 Then
                Return Nothing
            Else
                ' With the invariant culture the text has no group separators, so 1234 is written
                ' as "1234" on every machine.
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return c.ConvertToInvariantString(Me.Count)
            End If
        End Get
        Set(ByVal value As String)
            ' Nothing and "" both go to the else branch.
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' Text that is not a valid integer makes the converter throw, and Count keeps its
                ' old value.
                Me.Count = c.ConvertFromInvariantString(value)
            Else
                Me.Count = 0
            End If
        End Set
    End Property

#End Region

#Region "Property StretchMargins"

    ''' <summary>
    ''' Padding is stored through StretchMargins_XmlSurrogate as an invariant-culture string, so the
    ''' saved file does not depend on the user's list separator.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            ' Padding is compared by value across all four sides, so assigning new Padding(2) over
            ' Padding(2, 2, 2, 2) changes nothing.
            If _stretchMargins <> value Then _stretchMargins = value
        End Set
    End Property

    ''' <summary>
    ''' The attribute name is fixed here rather than taken from the surrogate's own name, so
    ''' renaming the surrogate does not change the saved XML.
    ''' </summary>
    <XmlAttribute("stretchMargins")> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Padding.Empty is left out of the XML, and a missing attribute loads back as
            ' Padding.Empty. Other values are written left, top, right, bottom, for example
            ' Padding(4, 6, 4, 6) becomes "4, 6, 4, 6".
            If stretchMargins <> Padding.Empty Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return c.ConvertToInvariantString(stretchMargins)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' The converter returns a boxed Padding that DirectCast unboxes. Text it cannot
                ' parse throws before the assignment, so the margins keep their previous value.
                stretchMargins = DirectCast(c.ConvertFromInvariantString(value), Padding)
            Else
                stretchMargins = Padding.Empty
            End If
        End Set
    End Property

#End Region

#Region "Property Image"

    ''' <summary>
    ''' Excluded from XML. The image is written as encoded bytes in the "image" element, which
    ''' XmlSerializer stores as base64.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public Property Image() As Bitmap
        Get
            ' Returns the stored reference itself, so a caller that disposes the result leaves
            ' this object holding a disposed bitmap.
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            ' The comparison is by reference, so assigning an equal copy still replaces the stored
            ' bitmap.
            If Not (_image Is value) Then _image = value
        End Set
    End Property
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            ' The converter returns the encoded image file bytes. A null image writes no element.
            If Image IsNot Nothing Then
                ' Image.GetType() resolves the runtime type. Bitmap inherits the ImageConverter
                ' registered on Image, and that converter can produce a byte array.
                Dim c As TypeConverter = TypeDescriptor.GetConverter(Image.GetType())
                Return DirectCast(c.ConvertTo(Image, GetType(Byte())), Byte())
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' GDI+ reads from the stream for as long as the bitmap lives, so the MemoryStream
                ' is not closed here. Bytes that are not a readable image throw ArgumentException.
                Image = New Bitmap(New MemoryStream(value))
            Else
                ' An absent image element never reaches this setter, so the bitmap only becomes
                ' Nothing this way when the serializer passes Nothing explicitly.
                Image = Nothing
            End If
        End Set
    End Property

#End Region

End Class

#End Region

#Region "FrameRight Class"
''' <summary>
''' Same layout and XML shape as CFrameLeft.
''' </summary>
Public Class CFrameRight

    Private _stretchMargins As Padding
    Private _image As Bitmap
    Dim intCount As Integer

    ''' <summary>
    ''' Neither parameter is checked. A Nothing image is accepted and simply produces no image
    ''' element when saved.
    ''' </summary>
    Public Sub New(ByVal m_img As System.Drawing.Image, ByVal m_stretchMargins As System.Windows.Forms.Padding)
        _image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    Public Sub New()
    End Sub

#Region "Property Count"
    <XmlIgnoreAttribute()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            If Me.intCount <> value Then Me.intCount = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same attribute name, "Count", as the other frame classes, so all four write the
    ''' same attribute shape.
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            If Me.Count = 0 Then
                Return Nothing
            Else
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return c.ConvertToInvariantString(Me.Count)
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' ConvertFromInvariantString returns Object, and the assignment relies on implicit
                ' conversion to Integer, which compiles only with Option Strict Off.
                Me.Count = c.ConvertFromInvariantString(value)
            Else
                Me.Count = 0
            End If
        End Set
    End Property

#End Region

#Region "Property StretchMargins"
    <XmlIgnoreAttribute()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            ' Only an assignment that differs on at least one side replaces the stored margins.
            If _stretchMargins <> value Then _stretchMargins = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlAttribute("stretchMargins")> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Only the all-zero value is omitted, so Padding(0, 0, 0, 1) is still written, as "0,
            ' 0, 0, 1".
            If stretchMargins <> Padding.Empty Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return c.ConvertToInvariantString(stretchMargins)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                stretchMargins = DirectCast(c.ConvertFromInvariantString(value), Padding)
            Else
                stretchMargins = Padding.Empty
            End If
        End Set
    End Property

#End Region

#Region "Property Image"

    <XmlIgnoreAttribute()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            ' The previous bitmap is only dropped here, not disposed, so whoever created it still
            ' owns its disposal.
            If Not (_image Is value) Then _image = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Image IsNot Nothing Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(Image.GetType())
                Return DirectCast(c.ConvertTo(Image, GetType(Byte())), Byte())
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' Each load builds a fresh Bitmap, so even identical bytes give a new reference
                ' and the check in Image always replaces the stored bitmap.
                Image = New Bitmap(New MemoryStream(value))
            Else
                Image = Nothing
            End If
        End Set
    End Property

#End Region

End Class

#End Region

#Region "FrameCaption Class"
''' <summary>
''' Same layout and XML shape as CFrameLeft.
''' </summary>
Public Class CFrameCaption

    Private _stretchMargins As Padding
    Private _image As Bitmap
    Dim intCount As Integer

    ''' <summary>
    ''' The image and margins become the object's state as given. Count stays 0 until it is set
    ''' separately.
    ''' </summary>
    Public Sub New(ByVal m_img As System.Drawing.Image, ByVal m_stretchMargins As System.Windows.Forms.Padding)
        _image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    Public Sub New()
    End Sub

#Region "Property Count"
    <XmlIgnoreAttribute()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            If Me.intCount <> value Then Me.intCount = value
        End Set
    End Property
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Negative counts are kept, so Count = -3 is written as "-3". Only 0 is left out.
            If Me.Count = 0 Then
                Return Nothing
            Else
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return c.ConvertToInvariantString(Me.Count)
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' A value outside the Integer range, such as "3000000000", makes the converter
                ' throw, and Count stays unchanged.
                Me.Count = c.ConvertFromInvariantString(value)
            Else
                Me.Count = 0
            End If
        End Set
    End Property
#End Region

#Region "Property StretchMargins"
    <XmlIgnoreAttribute()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            ' Padding has value semantics, so the stored margins are a copy and later changes to
            ' the caller's variable do not reach them.
            If _stretchMargins <> value Then _stretchMargins = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlAttribute("stretchMargins")> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            If stretchMargins <> Padding.Empty Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return c.ConvertToInvariantString(stretchMargins)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' An absent attribute never calls this setter, and the field already defaults to
                ' Padding.Empty, so both paths end with empty margins.
                stretchMargins = DirectCast(c.ConvertFromInvariantString(value), Padding)
            Else
                stretchMargins = Padding.Empty
            End If
        End Set
    End Property

#End Region

#Region "Property Image"
    <XmlIgnoreAttribute()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            If Not (_image Is value) Then _image = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Image IsNot Nothing Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(Image.GetType())
                ' The result is the encoded image file as bytes, not raw pixels, so a loaded
                ' bitmap has the same size and format information as the saved one.
                Return DirectCast(c.ConvertTo(Image, GetType(Byte())), Byte())
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The new Bitmap keeps the MemoryStream alive, and the stream wraps the
                ' deserialized byte array without copying it.
                Image = New Bitmap(New MemoryStream(value))
            Else
                Image = Nothing
            End If
        End Set
    End Property

#End Region

End Class

#End Region

#Region "FrameBottom Class"
''' <summary>
''' Same layout and XML shape as CFrameLeft.
''' </summary>
Public Class CFrameBottom

    Private _stretchMargins As Padding
    Private _image As Bitmap
    Dim intCount As Integer

    ''' <summary>
    ''' Takes the same parameters, in the same order, as the constructors of the other three frame
    ''' classes.
    ''' </summary>
    Public Sub New(ByVal m_img As System.Drawing.Image, ByVal m_stretchMargins As System.Windows.Forms.Padding)
        _image = m_img
        _stretchMargins = m_stretchMargins
    End Sub

    Public Sub New()
    End Sub

#Region "Property Count"
    <XmlIgnoreAttribute()> _
    Public Property Count() As Integer
        Get
            Return intCount
        End Get
        Set(ByVal value As Integer)
            If Me.intCount <> value Then Me.intCount = value
        End Set
    End Property
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Leaving zero out keeps files written with default counts free of a Count attribute.
            If Me.Count = 0 Then
                Return Nothing
            Else
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return c.ConvertToInvariantString(Me.Count)
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' Text is parsed with the invariant culture, so a file saved on one machine loads
                ' the same way under any regional setting.
                Me.Count = c.ConvertFromInvariantString(value)
            Else
                Me.Count = 0
            End If
        End Set
    End Property
#End Region

#Region "Property StretchMargins"
    <XmlIgnoreAttribute()> _
    Public Property stretchMargins() As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            ' Writes through the field directly, so stretchMargins and StretchMargins_XmlSurrogate
            ' always report the same margins.
            If _stretchMargins <> value Then _stretchMargins = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlAttribute("stretchMargins")> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Padding.Empty is (0, 0, 0, 0), so one non-zero side is enough for the margins to be
            ' written.
            If stretchMargins <> Padding.Empty Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return c.ConvertToInvariantString(stretchMargins)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' For example, "4, 6, 4, 6" loads back as left 4, top 6, right 4, bottom 6.
                stretchMargins = DirectCast(c.ConvertFromInvariantString(value), Padding)
            Else
                stretchMargins = Padding.Empty
            End If
        End Set
    End Property

#End Region

#Region "Property Image"
    <XmlIgnoreAttribute()> _
    Public Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            ' Reference comparison means an equal but distinct Bitmap replaces the stored one,
            ' while the same instance is a no-op.
            If Not (_image Is value) Then _image = value
        End Set
    End Property
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    <XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            ' Encoding the image happens on every read of this getter, so each save call
            ' re-encodes the bitmap.
            If Image IsNot Nothing Then
                Dim c As TypeConverter = TypeDescriptor.GetConverter(Image.GetType())
                Return DirectCast(c.ConvertTo(Image, GetType(Byte())), Byte())
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The bytes decoded here are the ones the serializer read from the element's
                ' base64 text, and they must form a complete image file.
                Image = New Bitmap(New MemoryStream(value))
            Else
                ' Clears only this object's reference and does not touch any bitmap held
                ' elsewhere.
                Image = Nothing
            End If
        End Set
    End Property

#End Region

End Class

#End Region
