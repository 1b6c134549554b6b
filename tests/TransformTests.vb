Public Class TransformTests
    Inherits RootedTest

    <Fact>
    Public Sub J4_Transform_PassesParametersAndWrapsErrors()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddParam("p", "1") : lArgs.AddParam("p", "2")
        Dim lOut As BExXMLDoc = lIn.Transform(Xsl("<xsl:param name='p'/><xsl:template match='a'><b v='{$p}'/></xsl:template>"), lArgs)
        Assert.Equal("<b v=""2"" />", lOut.OuterXml)

        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='a'><xsl:bogus/></xsl:template>"), lArgs))
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='a'><xsl:message terminate='yes'>stop</xsl:message></xsl:template>"), lArgs))
    End Sub

    <Fact>
    Public Sub J7_TransformInplaceAndWriter_TransformOnce()
        Dim lWrap As BExXMLDoc = Xsl("<xsl:template match='/'><w><xsl:copy-of select='*'/></w></xsl:template>")
        Dim lDoc1 As New BExXMLDoc : lDoc1.LoadXml("<a/>")
        Dim lDoc2 As New BExXMLDoc : lDoc2.LoadXml("<a/>")
        Assert.Equal("<w><a /></w>", lDoc1.TransformInplace(lWrap, New Xsl.XsltArgumentList).OuterXml)
        Assert.Equal("<w><a /></w>", lDoc2.TransformInplace2(lWrap, New Xsl.XsltArgumentList).OuterXml)

        Dim lBack As New BExXMLDoc
        lBack.FromWriter(lDoc1.Transform(lWrap, New Xsl.XsltArgumentList, New StringWriter))
        Assert.Equal("<w><w><a /></w></w>", lBack.DocumentElement.OuterXml)
    End Sub

End Class
