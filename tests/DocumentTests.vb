Public Class DocumentTests
    Inherits RootedTest

    <Fact>
    Public Sub J1_LoadFile_TakesDocTypeFromExtensionAndCaches()
        Put("in/a.xsl", "<x/>") : Put("in/b.HTM", "<html/>") : Put("in/c.txt", "<c/>")
        Dim lXsl As New BExXMLDoc : lXsl.LoadFile("in/a.xsl")
        Dim lHtml As New BExXMLDoc : lHtml.LoadFileFN(Path.Combine(Root, "in/b.HTM"))
        Dim lXml As New BExXMLDoc : lXml.Load("in/c.txt")
        Assert.Equal(BExXMLDoc.XMLDocType.XSL, lXsl.DocType)
        Assert.Equal(BExXMLDoc.XMLDocType.HTML, lHtml.DocType)
        Assert.Equal(BExXMLDoc.XMLDocType.XML, lXml.DocType)
        Assert.Same(lXsl, BExXThree.Document("in/a.xsl"))
        Assert.Equal("<c />", New BExXMLDoc(lXml.DocumentElement).OuterXml)
    End Sub

End Class
