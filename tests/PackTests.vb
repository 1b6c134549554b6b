Public Class PackTests
    Inherits RootedTest

    Private Const cBI As String = "xmlns:B='http://xml.sap.com/2005/01/bi/wad/bisp'"

    <Fact>
    Public Sub J12_PackXML_UnPackXML_RestoresAllThreeSteps()
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml("<r " & cBI & "><e><B:PACKITATTR><attribute>v</attribute></B:PACKITATTR></e><f><B:PACKIT><k a='1'/>t</B:PACKIT></f><g/><B:PACKITPREVSIB><s/></B:PACKITPREVSIB></r>")
        lDoc.PackXML()
        Dim lE As XmlElement = lDoc.DocumentElement("e")
        Assert.False(lE.HasChildNodes)
        Assert.Equal("true", lE.GetAttribute("sapbwhasattr"))
        Dim lName As String = lE.Attributes(0).Name
        Assert.StartsWith("_missing_attribute_", lName)
        Assert.Equal("<r " & cBI.Replace("'", """") & "><e " & lName & "=""sapbwpack://PGF0dHJpYnV0ZT52PC9hdHRyaWJ1dGU+"" sapbwhasattr=""true""></e><f SAPBWPACK=""+ADw-k a+AD0AIg-1+ACI- /+AD4-t""></f><g SAPBWPACKPREVSIB=""+ADw-s /+AD4-"" /></r>", lDoc.OuterXml)

        lDoc.UnPackXML()
        Assert.Equal("<r " & cBI.Replace("'", """") & "><e><attribute name=""" & lName & """>v</attribute></e><f SAPBWPACK=""""><B:PACKIT><k a=""1"" />t</B:PACKIT></f><g SAPBWPACKPREVSIB="""" /><B:PACKITPREVSIB><s /></B:PACKITPREVSIB></r>", lDoc.OuterXml)
    End Sub

End Class
