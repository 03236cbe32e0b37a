' Holds a skin's window background colour and stores it as a WindowBKColor XML element through a
' hidden string surrogate.
Imports System.ComponentModel
Imports System.Xml.Serialization


Public Class CStyleColor
    Private m_WindowBKColor As Color

    <XmlIgnore()> _
    Public Property WindowBKColor() As Color
        Get
            Return Me.m_WindowBKColor
        End Get
        Set(ByVal Value As Color)
            If Not Me.m_WindowBKColor.Equals(Value) Then
                Me.m_WindowBKColor = Value
            End If
        End Set
    End Property

    <XmlElement("WindowBKColor"), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Property WindowBKColor_XmlSurrogate() As String
        Get
            ' Color.Empty writes no element. A missing element never calls the setter, so
            ' WindowBKColor stays Color.Empty after loading.
            If Not Me.WindowBKColor.Equals(Color.Empty) Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Color))
                Return getConverter.ConvertToInvariantString(Me.WindowBKColor)
            Else
                Return Nothing
            End If
        End Get

        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim getConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(Color))
                Me.WindowBKColor = CType(getConverter.ConvertFromInvariantString(value), Color)
            Else
                ' An empty element instead loads this fixed fallback colour, so an empty element
                ' and a missing one load differently.
                Me.WindowBKColor = Color.FromArgb(186, 238, 186)
            End If
        End Set
    End Property

End Class
