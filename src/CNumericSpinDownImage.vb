' Keeps a bitmap for a numeric spin-down skin, together with its stretch margins and a count, in a
' form XmlSerializer can save. The strongly typed properties carry XmlIgnore, and hidden surrogate
' properties stand in for them. Count and margins travel as invariant-culture attribute strings,
' and the bitmap travels as a byte-array element. Unset values are returned as Nothing and skipped
' on save, and they are reset on load when absent.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Drawing.Imaging

''' <summary>
''' Image settings saved to XML through surrogate properties.
''' </summary>
Public Class CNumericSpinDownImage
    Private _stretchMargins As Padding
    Private _image As Bitmap
    Private intCount As Integer

    ''' <summary>
    ''' The Image parameter is narrowed into a Bitmap field, so only a Bitmap or Nothing can be
    ''' passed without a run-time cast failure.
    ''' </summary>
    Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        _image = m_img
        _stretchMargins = m_stretchMargins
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
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' With Count at 0 no attribute is produced; with Count at 25 the attribute reads
            ' Count="25".
            If (Me.Count <> 0) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                Return tc.ConvertToInvariantString(Me.Count)
            End If

            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' Non-integer text causes the converter to throw, which halts deserialization.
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
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), XmlAttribute("stretchMargins")> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Only margins with some nonzero side are saved; Padding.Empty produces no
            ' stretchMargins attribute.
            If Me.stretchMargins <> Padding.Empty Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                Return tc.ConvertToInvariantString(Me.stretchMargins)
            End If

            Return Nothing
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim tc As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                ' The Padding converter parses the same invariant-culture text it produced on
                ' save, and invalid text throws.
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
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Me.Image IsNot Nothing Then
                ' The bitmap's own type converter produces encoded image bytes, which
                ' XmlSerializer renders as base64 inside the image element.
                Dim cv As TypeConverter = TypeDescriptor.GetConverter(Me.Image.GetType)
                Return DirectCast(cv.ConvertTo(Me.Image, GetType(Byte())), Byte())
            End If
            Return Nothing
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The stream is deliberately left open, since a Bitmap loaded from a stream keeps
                ' using it.
                Me.Image = New Bitmap(New IO.MemoryStream(value))
            Else
                Me.Image = Nothing
            End If
        End Set
    End Property
End Class
