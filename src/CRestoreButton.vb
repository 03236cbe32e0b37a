' Holds the skin for a restore button and makes it savable with XmlSerializer: a frame bitmap, its
' frame count and stretch margins. Each real property is hidden from XML by XmlIgnore and carried
' by a surrogate. The count and margins go through invariant-culture type converters into
' attributes, and the bitmap goes through its converter into a byte-array "image" element. Values
' at their default, a Count of 0 or Padding.Empty margins, produce no attribute, and loading
' without the attribute gives those same defaults.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.ComponentModel

Public Class CRestoreButton

#Region "Skin Drawing"
    ''' <summary>
    ''' 自定义 RestoreButton
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal m_img As Image, ByVal m_stretchMargins As Padding)
        ' The field is typed Bitmap, so passing an Image of another kind fails the conversion at
        ' run time.
        _image = m_img
        Me._stretchMargins = m_stretchMargins
    End Sub

    ''' <summary>
    ''' Parameterless constructor required by XmlSerializer, which then fills the object through the
    ''' surrogate setters.
    ''' </summary>
    Public Sub New()
    End Sub
    <XmlIgnore()> _
    Public Property Count As Integer
        Get
            Return intCount
        End Get
        Set(value As Integer)
            If Not intCount = value Then
                intCount = value
            End If
        End Set
    End Property
    Dim intCount As Integer
    <Browsable(False)> _
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <XmlAttribute("Count")> _
    Public Property Count_XmlSurrogate() As String
        Get
            ' Nothing compared with an Integer means 0, so Count 0 writes no attribute; Count 3
            ' writes "3".
            If Count = Nothing Then Return Nothing
            Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
            Return conv.ConvertToInvariantString(Count)
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(Integer))
                ' Invariant-culture parsing keeps files portable between locales; non-numeric text
                ' throws here.
                Count = conv.ConvertFromInvariantString(Value)
            Else
                Count = Nothing
            End If
        End Set
    End Property
    <XmlIgnore()> _
    Public Property stretchMargins As Padding
        Get
            Return _stretchMargins
        End Get
        Set(ByVal value As Padding)
            If (_stretchMargins <> value) Then
                _stretchMargins = value
            End If
        End Set
    End Property
    Private _stretchMargins As Padding

    <Browsable(False)> _
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <XmlAttribute("stretchMargins")> _
    Public Property StretchMargins_XmlSurrogate() As String
        Get
            ' Returning Nothing for empty margins drops the attribute; on load, the missing value
            ' becomes Padding.Empty again.
            If stretchMargins = Padding.Empty Then Return Nothing
            Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
            Return conv.ConvertToInvariantString(stretchMargins)
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim conv As TypeConverter = TypeDescriptor.GetConverter(GetType(Padding))
                stretchMargins = DirectCast(conv.ConvertFromInvariantString(Value), Padding)
            Else
                stretchMargins = Padding.Empty
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property Image As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal value As Bitmap)
            If _image IsNot value Then
                _image = value
            End If
        End Set
    End Property
    Private _image As Bitmap

    <Browsable(False)> _
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <XmlElement("image")> _
    Public Property Image_XmlSurrogate() As Byte()
        Get
            If Image Is Nothing Then Return Nothing
            Dim conv As TypeConverter = TypeDescriptor.GetConverter(Image.GetType())
            ' The bitmap is converted to bytes by the converter for its runtime type, and
            ' XmlSerializer stores the array as base64.
            Return DirectCast(conv.ConvertTo(Image, GetType(Byte())), Byte())
        End Get
        Set(ByVal Value As Byte())
            If Value IsNot Nothing Then
                ' The stream stays open because GDI+ may keep reading it while the Bitmap is in
                ' use.
                Image = New Bitmap(New MemoryStream(Value))
            Else
                Image = Nothing
            End If
        End Set
    End Property
#End Region

End Class
