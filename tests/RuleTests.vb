Public Class RuleTests
    Inherits RootedTest

    <Fact>
    Public Sub J8_TransformByRule_ChainsStepsThroughTemporaryDocument()
        Put("rules/wrap.xsl", CopyXsl & "<xsl:param name='tag'/><xsl:template match='/*'><xsl:element name='{$tag}'><xsl:copy-of select='.'/></xsl:element></xsl:template></xsl:stylesheet>")
        Put("rules/count.xsl", CopyXsl & "<xsl:template match='/*'><n><xsl:value-of select='count(//*)'/></n></xsl:template></xsl:stylesheet>")
        Put("rules/r.rul", "rem two steps" & vbLf & "msxsl RULEINPUT wrap.xsl -o temporary1 tag=w" & vbLf & "msxsl temporary1 count.xsl -o temporary2" & vbLf)
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a><b/></a>")
        Assert.Equal("<n>3</n>", lIn.TransformByRule("rules/r.rul").OuterXml)
    End Sub

End Class
