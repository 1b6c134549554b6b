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

    <Fact>
    Public Sub J10_TracedRule_LeavesEachStepInItsTraceFolder()
        Put("r/copy.xsl", CopyXsl & "</xsl:stylesheet>")
        Put("r/r.rul", "msxsl RULEINPUT copy.xsl -o temporary1 Mode=x")
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        BExCommon.BExLogServices.BExTrace.TrcApp.Level = TraceLevel.Verbose
        Try
            lIn.TransformByRule("r/r.rul")
        Finally
            BExCommon.BExLogServices.BExTrace.TrcApp.Level = TraceLevel.Off
        End Try
        Dim lDir As String = BExCommon.BExFileServices.ResolveFilename(BExCommon.BExFileServices.LastUniqueTraceDir())
        Dim lFiles As New List(Of String)(Directory.GetFiles(lDir))
        For Each lExt As String In {".cmd.xml", ".xsl", ".inp.xml", ".out.xml"}
            Assert.Single(lFiles.FindAll(Function(f) f.EndsWith(lExt) AndAlso Not f.EndsWith(".out" & lExt)))
        Next
        Dim lCmd As New XmlDocument : lCmd.Load(lFiles.Find(Function(f) f.EndsWith(".cmd.xml")))
        Assert.Equal("msxsl RULEINPUT copy.xsl -o temporary1 Mode=x", lCmd.DocumentElement("CMDLINE", BExXThree.BINamespaceURI).InnerText)
        Assert.Equal("x", lCmd.SelectSingleNode("//*[@name='Mode']").InnerText)
    End Sub

    <Fact>
    Public Sub J11_ErrorHTML_ShowsLastExceptionAndItsInnerOne()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='/'><xsl:message terminate='yes'>stop here</xsl:message></xsl:template>"), New BExXSLTArgumentList))
        Dim lHtml As String = BExXThree.ErrorHTML()
        Assert.Contains("Message: XMLException", lHtml)
        Assert.Contains("Inner Exception: <br>Message: Transform terminated: 'stop here'", lHtml)
        Assert.Equal(lHtml, File.ReadAllText(New Uri(BExXThree.ErrorURL()).LocalPath))
    End Sub

End Class
