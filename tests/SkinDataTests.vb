Imports System.Xml.Serialization

Public Class SkinDataTests
    ''' <summary>
    ''' Property names of every strip the engine exposes, read by name in both tests so each strip
    ''' type is covered.
    ''' </summary>
    Private Shared ReadOnly ImageNames() As String = {"ButtonImage", "CheckBoxImage", "CloseButton", "RestoreButton", "ComboBoxArrowImage", "ComboBoxImage", "DateTimePickerArrowImage", "DateTimePickerImage", "FrameBottom", "FrameCaption", "FrameLeft", "FrameRight", "ListViewImage", "MaxButton", "MinButton", "ProgressBarChunkImage", "ProgressBarImage", "RadioButtonImage", "TabControlImage", "TabPageImage", "ScrollTrackImage", "ScrollThumbImage", "ScrollArrowImage"}

    <Fact>
    Public Sub TheShippedSkinSetsStyleColorAndLoadSkinImageFillsTheEngine()
        Dim engine As New MyControlEngine.MyControlEngine
        engine.SkinFile = SkinPath
        ' Setting SkinFile loads the colours at once, but the strips stay Nothing until
        ' LoadSkinImage.
        SameColor(Color.FromArgb(210, 225, 240), engine.StyleColor.WindowBKColor)
        Assert.Null(engine.ButtonImage)

        engine.LoadSkinImage()
        For Each name As String In ImageNames
            Dim strip As Object = CallByName(engine, name, CallType.Get)
            ' CallByName returns Object, so Image and Count are read late-bound.
            Assert.True(strip IsNot Nothing AndAlso strip.Image IsNot Nothing AndAlso strip.Count > 0, name)
        Next
    End Sub

    Private Shared Function ToXml(ByVal value As Object) As String
        Using w As New IO.StringWriter()
            Call New XmlSerializer(value.GetType()).Serialize(w, value)
            Return w.ToString()
        End Using
    End Function

    Private Shared Function FromXml(Of T)(ByVal xml As String) As T
        Using r As New IO.StringReader(xml)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(r), T)
        End Using
    End Function

    <Fact>
    Public Sub ImageStripsKeepTheirXmlForm()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the list separator is a semicolon, so finding comma-separated margins shows
        ' they are written independent of the current culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim bmp As New Bitmap(4, 2)
            bmp.SetPixel(3, 1, Color.FromArgb(255, 10, 20, 30))
            Dim strip As New CButtonImage(bmp, New Padding(1, 2, 3, 4))

            Dim xml As String = ToXml(strip)
            ' A Count left unset is not written, yet once set it must come back from the XML.
            Assert.DoesNotContain("Count=", xml)
            Assert.Contains("stretchMargins=""1, 2, 3, 4""", xml)

            strip.Count = 4
            Dim back As CButtonImage = FromXml(Of CButtonImage)(ToXml(strip))
            Assert.Equal(4, back.Count)
            Assert.Equal(New Padding(1, 2, 3, 4), back.stretchMargins)
            ' The pixel surviving the round trip shows the bitmap itself is stored in the XML.
            SameColor(Color.FromArgb(255, 10, 20, 30), back.Image.GetPixel(3, 1))

            Assert.Equal(0, FromXml(Of CCheckBoxImage)("<CCheckBoxImage />").Count)

            For Each name As String In ImageNames
                Dim t As Type = GetType(MyControlEngine.MyControlEngine).GetProperty(name).PropertyType
                Dim first As Object = Activator.CreateInstance(t, bmp, Padding.Empty)
                Activator.CreateInstance(t, New Bitmap(2, 2), Padding.Empty)
                ' Building a second strip of the same type must leave the first one's Image
                ' untouched, so no image is shared between instances.
                Assert.True(first.Image Is bmp, name)
            Next
        Finally
            ' The culture is restored even when an assertion fails, so later tests on this thread
            ' do not run under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub AnEmptyWindowBKColorElementGivesTheDefaultGreen()
        ' An empty WindowBKColor element gives the default green 186, 238, 186, while an absent
        ' one leaves Color.Empty.
        SameColor(Color.FromArgb(186, 238, 186), FromXml(Of CStyleColor)("<CStyleColor><WindowBKColor /></CStyleColor>").WindowBKColor)
        SameColor(Color.Empty, FromXml(Of CStyleColor)("<CStyleColor />").WindowBKColor)
    End Sub
End Class
