''' <summary>
''' Runs rule files through the rule entry points of BExXMLDoc and BExXThree. Each line names a
''' command, an input, a stylesheet, "-o" and an output, then name=value parameters. RULEINPUT
''' stands for the document given, an output name such as temporary1 feeds a later step, and
''' RULEOUTPUT, when set as a parameter, names the cached result. Stylesheets named in rules/r.rul
''' are found in rules/, and that folder becomes CONTEXTDIR. Further tests cover text output, trace
''' folders written at Verbose level and the error page after a failed transform.
''' </summary>
Public Class RuleTests
    Inherits RootedTest

    <Fact>
    Public Sub J8_TransformByRule_ChainsStepsThroughTemporaryDocument()
        Put("rules/wrap.xsl", CopyXsl & "<xsl:param name='tag'/><xsl:template match='/*'><xsl:element name='{$tag}'><xsl:copy-of select='.'/></xsl:element></xsl:template></xsl:stylesheet>")
        Put("rules/count.xsl", CopyXsl & "<xsl:template match='/*'><n><xsl:value-of select='count(//*)'/></n></xsl:template></xsl:stylesheet>")
        ' Step one wraps <a><b/></a> in <w>; step two counts w, a and b, giving 3.
        Put("rules/r.rul", "rem two steps" & vbLf & "msxsl RULEINPUT wrap.xsl -o temporary1 tag=w" & vbLf & "msxsl temporary1 count.xsl -o temporary2" & vbLf)
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a><b/></a>")
        Assert.Equal("<n>3</n>", lIn.TransformByRule("rules/r.rul").OuterXml)
    End Sub

    <Fact>
    Public Sub J8_Rule_ResolvesFileParametersContextAndErrors()
        Put("rules/inc/d.xml", "<d>ctx</d>") : Put("top.xml", "<t>root</t>")
        ' f reads the document named in LOOKFILE, c the file inc/d.xml under the rule's folder,
        ' and t top.xml at the root.
        Put("rules/look.xsl", CopyXsl & "<xsl:param name='LOOKFILE'/><xsl:param name='CONTEXTBWURI'/><xsl:param name='ROOTBWURI'/><xsl:template match='/*'><r f='{document($LOOKFILE)/*}' c='{document(concat($CONTEXTBWURI, ""inc/d.xml""))}' t='{document(concat($ROOTBWURI, ""top.xml""))}'/></xsl:template></xsl:stylesheet>")
        Put("rules/tag.xsl", CopyXsl & "<xsl:template match='/*'><x>tmp</x></xsl:template></xsl:stylesheet>")
        ' The rule's folder goes in front of its file names but not of its parameter values, so
        ' a temporary document is named in a parameter by its full name.
        Put("rules/r.rul", "msxsl RULEINPUT tag.xsl -o temporary1" & vbLf & "copy a b" & vbLf & "msxsl40 RULEINPUT look.xsl -o RULEOUTPUT LOOKFILE=rules/temporary1")
        ' RULEOUTPUT given by the caller names the key under which the result is cached.
        Dim lArgs As New BExXSLTArgumentList : lArgs.AddParam("RULEOUTPUT", "result")
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        Dim lOut As BExXMLDoc = lIn.TransformByRule("rules/r.rul", lArgs)
        Assert.Equal("<r f=""tmp"" c=""ctx"" t=""root"" />", lOut.OuterXml)
        Assert.Same(lOut, BExXThree.Document("result"))
        ' The run writes CONTEXTDIR into the caller's list: the folder part of "rules/r.rul".
        Assert.Equal("rules/", lArgs.GetParam("CONTEXTDIR", ""))
        ' A stylesheet without a base URI reads relative names under CONTEXTDIR.
        Assert.Equal("<r>ctx</r>", lIn.Transform(Xsl("<xsl:template match='a'><r><xsl:value-of select=""document('inc/d.xml')""/></r></xsl:template>"), lArgs).OuterXml)

        lIn.TransformInplaceByRule("rules/r.rul", lArgs)
        Assert.Equal(lOut.OuterXml, lIn.OuterXml)
        ' GetCommand gives Nothing for rem and unknown commands.
        Assert.Null(BExXSLCommand.GetCommand("rem x", "", lArgs))
        Assert.Null(BExXSLCommand.GetCommand("unknown x", "", lArgs))
        ' A missing rule file is reported as BExXMLServiceException.
        Assert.Throws(Of BExXMLServiceException)(Function() BExXMLDoc.FactoryFromTransformByRule("rules/none.rul"))

        ' A rule ending in copy gives its last transform, RULEOUTPUT on the last line names the
        ' result, and a rule without a transform gives its input back.
        Put("rules/c.rul", "msxsl RULEINPUT tag.xsl -o temporary1" & vbLf & "copy a b")
        Assert.Equal("<x>tmp</x>", lIn.TransformByRule("rules/c.rul").OuterXml)
        Put("rules/o.rul", "msxsl RULEINPUT tag.xsl -o RULEOUTPUT RULEOUTPUT=lineout")
        Dim lLineOut As BExXMLDoc = lIn.TransformByRule("rules/o.rul")
        Assert.Same(BExXThree.Document("lineout"), lLineOut)
        Put("rules/e.rul", "rem nothing to do")
        ' With no transform step the very input instance comes back.
        Assert.Same(lIn, lIn.TransformByRule("rules/e.rul"))
    End Sub

    <Fact>
    Public Sub J9_RuleNONXML_LastStepWritesText()
        ' translate maps a to A and b to B, so n='ab' becomes 'AB'.
        Put("r/up.xsl", CopyXsl & "<xsl:template match='@n'><xsl:attribute name='n'><xsl:value-of select='translate(., ""ab"", ""AB"")'/></xsl:attribute></xsl:template></xsl:stylesheet>")
        Put("r/sql.xsl", CopyXsl & "<xsl:output method='text'/><xsl:param name='S'/><xsl:template match='/t'>SELECT <xsl:value-of select='@n'/> FROM <xsl:value-of select='$S'/>;</xsl:template></xsl:stylesheet>")
        ' msxsl2nonxml as the last step gives text output; S=dbo fills the stylesheet's parameter.
        Put("r/r.rul", "msxsl RULEINPUT up.xsl -o temporary" & vbLf & "msxsl2nonxml temporary sql.xsl -o temporary.sql S=dbo")
        Put("in.xml", "<t n='ab'/>")
        Dim lIn As New BExXMLDoc : lIn.LoadFile("in.xml")
        Assert.Equal("SELECT AB FROM dbo;", lIn.TransformByRuleNONXML("r/r.rul").ToString)
        ' Here the input is the key given in RULEINPUT, not a document.
        Dim lArgs As New BExXSLTArgumentList : lArgs.AddParam("RULEINPUT", "in.xml")
        Assert.Equal("SELECT AB FROM dbo;", BExXMLDoc.FactoryTransformByRuleNONXML("r/r.rul", lArgs).ToString)
        Assert.Equal("SELECT AB FROM dbo;", BExXThree.ExecuteRuleNONXML("r/r.rul", lIn, New BExXSLTArgumentList).ToString)
    End Sub

    <Fact>
    Public Sub J10_TracedRule_LeavesEachStepInItsTraceFolder()
        Put("r/copy.xsl", CopyXsl & "</xsl:stylesheet>")
        Put("r/text.xsl", CopyXsl & "<xsl:output method='text'/><xsl:template match='/'>t</xsl:template></xsl:stylesheet>")
        Put("r/r.rul", "msxsl RULEINPUT copy.xsl -o temporary1 Mode=x" & vbLf & "msxsl2nonxml temporary1 text.xsl -o temporary2")
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        ' TrcApp is shared; the Finally turns it off again so other tests write no trace files.
        BExCommon.BExLogServices.BExTrace.TrcApp.Level = TraceLevel.Verbose
        Try
            lIn.TransformByRuleNONXML("r/r.rul")
        Finally
            BExCommon.BExLogServices.BExTrace.TrcApp.Level = TraceLevel.Off
        End Try
        Dim lDirs() As String = Directory.GetDirectories(Path.Combine(Root, "trace"))
        ' One folder for each of the two steps.
        Assert.Equal(2, lDirs.Length)
        ' The last trace folder belongs to the second step and ends in its stylesheet's file name.
        Assert.EndsWith("_text.xsl", BExCommon.BExFileServices.LastUniqueTraceDir().TrimEnd("/"c))
        For Each lExt As String In {".cmd.xml", ".xsl", ".inp.xml", ".out.xml", ".out.nonxml"}
            Dim lCount As Integer = 0
            For Each lDir As String In lDirs
                ' Subtracting the .out files keeps only names ending in lExt itself: each step
                ' leaves a command, stylesheet and input (2 in all), while the XML step leaves
                ' .out.xml and the text step .out.nonxml (1 each).
                lCount += Directory.GetFiles(lDir, "*" & lExt).Length - Directory.GetFiles(lDir, "*.out" & lExt).Length
            Next
            Assert.Equal(If(lExt.StartsWith(".out"), 1, 2), lCount)
        Next
        Dim lCmd As New XmlDocument
        lCmd.Load(Directory.GetFiles(Path.Combine(Root, "trace"), "*.cmd.xml", SearchOption.AllDirectories).First(Function(f) f.Contains("_copy.xsl")))
        ' The command trace holds the rule line, and each parameter as an element with its name.
        Assert.Equal("msxsl RULEINPUT copy.xsl -o temporary1 Mode=x", lCmd.DocumentElement("CMDLINE", BExXThree.BINamespaceURI).InnerText)
        Assert.Equal("x", lCmd.SelectSingleNode("//*[@name='Mode']").InnerText)
    End Sub

    <Fact>
    Public Sub J11_ErrorHTML_ShowsLastExceptionAndItsInnerOne()
        Dim lIn As New BExXMLDoc : lIn.LoadXml("<a/>")
        ' terminate='yes' stops the transform, and the failure arrives wrapped.
        Assert.Throws(Of BExXMLServiceException)(Function() lIn.Transform(Xsl("<xsl:template match='/'><xsl:message terminate='yes'>stop here</xsl:message></xsl:template>"), New BExXSLTArgumentList))
        Dim lHtml As String = BExXThree.ErrorHTML()
        Assert.Contains("Message: XMLException", lHtml)
        Assert.Contains("Inner Exception: <br>Message: Transform terminated: 'stop here'", lHtml)
        ' The file behind ErrorURL holds the same HTML as ErrorHTML.
        Assert.Equal(lHtml, File.ReadAllText(New Uri(BExXThree.ErrorURL()).LocalPath))
    End Sub

End Class
