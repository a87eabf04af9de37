''' <summary>
''' Tests the licence helpers and the XML helpers that the game's files pass through. ValidKey must
''' refuse a key that does not fit its device id, and ReadLicenceKey must return a file's text as
''' written. The XML tests pin what each getter returns when a node, element or attribute is missing
''' or malformed: an empty string, 0, False or an Empty value.
''' </summary>
Public Class LicencingTests

    <Fact>
    Public Sub ValidKeyRefusesAWrongKeyAndAnEmptyId()
        Dim lic As New Licencing
        Assert.False(lic.ValidKey("3D1219C7C4C5404A-AA1F6D2A48ADFDA4", "00000"))
        ' An id that is empty or only spaces is refused, whatever key comes with it.
        Assert.False(lic.ValidKey("", "00000"))
        Assert.False(lic.ValidKey("   ", ""))
    End Sub

    <Fact>
    Public Sub ReadLicenceKeyGivesTheFilesText()
        Dim lic As New Licencing
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        ' A file that does not exist yet reads as an empty string rather than throwing.
        Assert.Equal("", lic.ReadLicenceKey(file))
        IO.File.WriteAllText(file, "12345")
        Assert.Equal("12345", lic.ReadLicenceKey(file))
    End Sub

End Class

Public Class XMLFunctionsTests

    <Fact>
    Public Sub NodesAndAttributesAreReadWithTheirFallbacks()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<a><b><c>text</c></b><e t=""x"" n=""42"" bad=""z"" yes=""True"" pt=""3,4"" rc=""1, 2, 3, 4""/></a>")
        Dim root As Xml.XmlElement = doc.DocumentElement
        Assert.Equal("text", XMLFunctions.GetNodeText(root, "b/c"))
        Assert.Equal("", XMLFunctions.GetNodeText(root, "b/x"))
        ' A Nothing element gives an empty string, just as a missing path does.
        Assert.Equal("", XMLFunctions.GetNodeText(Nothing, "b/c"))
        XMLFunctions.SetNodeText(root, "b/c", "new")
        ' A trailing slash on the path still finds the node.
        Assert.Equal("new", XMLFunctions.GetNodeText(root, "b/c/"))

        Dim e As Xml.XmlElement = CType(XMLFunctions.SelectSingleNode(root, "e"), Xml.XmlElement)
        Assert.Equal("x", XMLFunctions.GetAttrib(e, "t"))
        Assert.Equal("", XMLFunctions.GetAttrib(Nothing, "t"))
        Assert.Equal(42, XMLFunctions.GetNumAttrib(e, "n"))
        ' Text that is not a number reads as 0 here, and as False from the Boolean getter.
        Assert.Equal(0, XMLFunctions.GetNumAttrib(e, "bad"))
        Assert.True(XMLFunctions.GetBoolAttrib(e, "yes"))
        Assert.False(XMLFunctions.GetBoolAttrib(e, "bad"))
        Assert.Equal(New Point(3, 4), XMLFunctions.GetPointAttrib(e, "pt"))
        Assert.Equal(Point.Empty, XMLFunctions.GetPointAttrib(e, "bad"))
        ' Spaces after the commas are accepted.
        Assert.Equal(New Rectangle(1, 2, 3, 4), XMLFunctions.GetRectAttrib(e, "rc"))
        ' A value with two parts instead of four gives Rectangle.Empty.
        Assert.Equal(Rectangle.Empty, XMLFunctions.GetRectAttrib(e, "pt"))
        XMLFunctions.SetAttrib(e, "n", "7")
        Assert.Equal(7, XMLFunctions.GetNumAttrib(e, "n"))
        XMLFunctions.SetAttrib(e, "t", "")
        ' Setting an attribute to an empty string removes it.
        Assert.False(e.HasAttribute("t"))
    End Sub

    <Fact>
    Public Sub ColoursPointsSizesRectanglesAndFontsAsText()
        Dim c As Color = Color.FromArgb(10, 20, 30)
        Assert.Equal("10 20 30", XMLFunctions.ColorToString(c))
        ' ColorToString writes spaces, but ConvertToColor reads commas, and a value with two parts
        ' gives Color.Empty.
        Assert.Equal(c, XMLFunctions.ConvertToColor("10,20,30"))
        Assert.Equal("", XMLFunctions.ColorToString(Color.Empty))
        Assert.Equal(Color.Empty, XMLFunctions.ConvertToColor("10 20"))
        Assert.Equal("3,4", XMLFunctions.PointToString(New Point(3, 4)))
        Assert.Equal("5,6", XMLFunctions.SizeToString(New Size(5, 6)))
        Assert.Equal("1,2,3,4", XMLFunctions.RectToString(New Rectangle(1, 2, 3, 4)))

        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<f fontsize=""14""/>")
        Dim font As New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)
        Dim name As String = font.Name
        XMLFunctions.SetFont(doc.DocumentElement, font)
        ' SetFont takes only the size from the element, so the font's name and style stay as they
        ' were.
        Assert.Equal(14.0F, font.Size)
        Assert.Equal(name, font.Name)
        Assert.Equal(FontStyle.Bold, font.Style)
    End Sub

End Class
