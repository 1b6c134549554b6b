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

End Class
