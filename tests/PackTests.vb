''' <summary>
''' Checks the packing of XML into attributes and back, the packed-attribute helpers on an HTML
''' element, and the hex encoding of strings. PackXML replaces three kinds of elements from the bisp
''' namespace with attributes, and UnPackXML is checked to restore their content as elements.
''' </summary>
Public Class PackTests
    Inherits RootedTest

    ''' <summary>
    ''' The B prefix marks the packing elements; single quotes are turned to double ones where the
    ''' output is compared.
    ''' </summary>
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
        ' The content comes back as child elements, while SAPBWPACK and SAPBWPACKPREVSIB stay as
        ' empty attributes.
        Assert.Equal("<r " & cBI.Replace("'", """") & "><e><attribute name=""" & lName & """>v</attribute></e><f SAPBWPACK=""""><B:PACKIT><k a=""1"" />t</B:PACKIT></f><g SAPBWPACKPREVSIB="""" /><B:PACKITPREVSIB><s /></B:PACKITPREVSIB></r>", lDoc.OuterXml)
    End Sub

    <Fact>
    Public Sub J13_PackedAttributes_OnHtmlElement()
        Dim lEl As New mshtml.HTMLElement("div")
        lEl.setAttribute("plain", "hello") : lEl.setAttribute("n", "42") : lEl.setAttribute("bad", "x1")
        Dim lXml As New XmlDocument : lXml.LoadXml("<v a='1'>t</v>")
        BExXMLDoc.setPackedAttributeXMLValue(lEl, "pk", lXml.DocumentElement)
        Assert.Equal("<div plain=""hello"" n=""42"" bad=""x1"" pk=""sapbwpack://PHYgYT0iMSI+dDwvdj4="" sapbwhasattr=""true""></div>", lEl.outerHTML)
        Assert.True(BExXMLDoc.isPackedAttribute(lEl, "pk"))
        Assert.Equal("<v a=""1"">t</v>", BExXMLDoc.getPackedAttributeStringValue(lEl, "pk"))
        Assert.Equal("<v a=""1"">t</v>", BExXMLDoc.getPackedAttributeXMLValue(lEl, "pk").OuterXml)

        Assert.False(BExXMLDoc.isPackedAttribute(lEl, "plain"))
        Assert.False(BExXMLDoc.isPackedAttribute(lEl, "missing"))
        Assert.Equal("", BExXMLDoc.getPackedAttributeStringValue(lEl, "plain"))
        Assert.Null(BExXMLDoc.getPackedAttributeXMLValue(lEl, "missing"))
        Assert.Equal("<x/>", BExXMLDoc.unpackAttribute(BExXMLDoc.packAttribute("<x/>")))
        ' A value that is not valid after the prefix gives "" instead of throwing.
        Assert.Equal("", BExXMLDoc.unpackAttribute("sapbwpack://!!"))
        ' Nothing removes the attribute.
        BExXMLDoc.setPackedAttributeXMLValue(lEl, "pk", CType(Nothing, XmlElement))
        Assert.Null(lEl.getAttribute("pk"))

        Assert.Equal(42, HTMLDOMServices.GetAttributeSafeInt(lEl, "n", 7))
        Assert.Equal(7, HTMLDOMServices.GetAttributeSafeInt(lEl, "bad", 7))
        Assert.Equal(7, HTMLDOMServices.GetAttributeSafeInt(lEl, "missing", 7))
        ' A non-number, a missing attribute or an object without getAttribute gives the default 7.
        Assert.Equal(7, HTMLDOMServices.GetAttributeSafeInt(New Object, "n", 7))
    End Sub

    <Fact>
    Public Sub J14_EncStringQ_DecStringQ()
        Dim lDoc As New BExXMLDoc
        ' Each character becomes four hex digits of its UTF-16 code: A is 0041, ä 00E4, € 20AC.
        Assert.Equal("004100E420AC", lDoc.EncStringQ("Aä€"))
        Assert.Equal("Aä€", lDoc.DecStringQ("004100E420AC"))
        ' The incomplete group "0" at the end is dropped.
        Assert.Equal("A", lDoc.DecStringQ("00410"))
    End Sub

End Class
