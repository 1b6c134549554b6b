''' <summary>
''' Tests BExXMLDoc.Transform and its variants, using stylesheets built by Xsl. Each test loads a
''' small input document, passes parameters through an argument list and checks either the output
''' markup or the text it produces. The first three tests also check that broken stylesheets and a
''' terminating xsl:message surface as BExXMLServiceException in plain XML, NONXML and MSXML40 mode.
''' The last test chains an in-place transform with a writer-based one, so its result depends on the
''' document already having been changed.
''' </summary>
Public Class TransformTests
    Inherits RootedTest

    <Fact>
    Public Sub J4_Transform_PassesParametersAndWrapsErrors()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        Dim lArgs As New BExXSLTArgumentList
        ' Two values are added under the same name "p", and the output expects v="2", so the later
        ' value is the one the stylesheet sees.
        lArgs.AddParam("p", "1") : lArgs.AddParam("p", "2")
        Dim lOut As BExXMLDoc = lIn.Transform(Xsl("<xsl:param name='p'/><xsl:template match='a'><b v='{$p}'/></xsl:template>"), lArgs)
        Assert.Equal("<b v=""2"" />", lOut.OuterXml)

        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='a'><xsl:bogus/></xsl:template>"), lArgs))
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='a'><xsl:message terminate='yes'>stop</xsl:message></xsl:template>"), lArgs))
    End Sub

    <Fact>
    Public Sub J5_TransformNONXML_GivesTextDoc()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<t n='T1'/>")
        Dim lArgs As New BExXSLTArgumentList : lArgs.AddParam("s", "dbo")
        ' With xsl:output method='text', the escaped &lt; in the template comes out as a literal
        ' "<", and the parameter and attribute values join into "dbo.T1".
        Dim lOut As BExXMLDoc = lIn.Transform(Xsl("<xsl:output method='text'/><xsl:param name='s'/><xsl:template match='t'>SELECT * FROM <xsl:value-of select='$s'/>.<xsl:value-of select='@n'/> WHERE a &lt; 1</xsl:template>"), lArgs, BExXMLDoc.ENUMXSLTransformationType.NONXML)
        ' Transform is declared to return BExXMLDoc, but in NONXML mode the instance must be a
        ' BExTextDoc.
        Dim lText As BExTextDoc = Assert.IsType(Of BExTextDoc)(lOut)
        Assert.Equal(BExXMLDoc.XMLDocType.NONXML, lText.DocType)
        Assert.Equal("SELECT * FROM dbo.T1 WHERE a < 1", lText.ToString)
        ' The test expects the relative path given to ToFile to resolve under Root, where the file
        ' is read back below.
        lText.ToFile("out/q.sql")
        lText.ToFileFN(Path.Combine(Root, "out/q2.sql"), False)
        Assert.Equal(lText.ToString, File.ReadAllText(Path.Combine(Root, "out/q.sql")))
        Assert.Equal(lText.ToString, File.ReadAllText(Path.Combine(Root, "out/q2.sql")))
        lText.LoadNonXML("other")
        Assert.Equal("other", lText.ToHTMLString)
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='t'><xsl:message terminate='yes'>x</xsl:message></xsl:template>"), lArgs, BExXMLDoc.ENUMXSLTransformationType.NONXML))
    End Sub

    <Fact>
    Public Sub J6_TransformMSXML40_PassesNamespacedParameters()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        Dim lArgs As New BExXSLTArgumentList
        ' The three-argument AddParam gives "q" the namespace urn:ns, which matches the
        ' stylesheet's n:q parameter only because both bind it to the same URI.
        lArgs.AddParam("p", "1") : lArgs.AddParam("q", "urn:ns", "2")
        Dim lXsl As BExXMLDoc = Xsl("<xsl:param name='p'/><xsl:param name='n:q' xmlns:n='urn:ns'/><xsl:template match='a'><b p='{$p}' q='{$n:q}' xmlns:n='urn:ns'/></xsl:template>")
        Assert.Equal("<b p=""1"" q=""2"" xmlns:n=""urn:ns"" />", lIn.Transform(lXsl, lArgs, BExXMLDoc.ENUMXSLTransformationType.MSXML40).DocumentElement.OuterXml)
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='a'><xsl:bogus/></xsl:template>"), lArgs, BExXMLDoc.ENUMXSLTransformationType.MSXML40))
    End Sub

    <Fact>
    Public Sub J7_TransformInplaceAndWriter_TransformOnce()
        Dim lWrap As BExXMLDoc = Xsl("<xsl:template match='/'><w><xsl:copy-of select='*'/></w></xsl:template>")
        Dim lDoc1 As New BExXMLDoc : lDoc1.LoadXml("<a/>")
        Dim lDoc2 As New BExXMLDoc : lDoc2.LoadXml("<a/>")
        Assert.Equal("<w><a /></w>", lDoc1.TransformInplace(lWrap, New Xsl.XsltArgumentList).OuterXml)
        Assert.Equal("<w><a /></w>", lDoc2.TransformInplace2(lWrap, New Xsl.XsltArgumentList).OuterXml)

        Dim lBack As New BExXMLDoc
        ' lDoc1 was already rewritten in place to <w><a/></w>, so wrapping it again gives two w
        ' levels; this shows that TransformInplace changed lDoc1 itself.
        lBack.FromWriter(lDoc1.Transform(lWrap, New Xsl.XsltArgumentList, New StringWriter))
        Assert.Equal("<w><w><a /></w></w>", lBack.DocumentElement.OuterXml)
    End Sub

End Class
