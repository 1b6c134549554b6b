''' <summary>
''' Tests the shared static helpers in BExXMLShared, which work on plain XmlDocument nodes.
''' EvalXPATH fills in parameters and works out the arithmetic inside brackets. SetXPATHCreating and
''' related calls build any missing path steps. The Parse*Val and ABAPXML helpers read typed values
''' and fall back to defaults. The tests also cover helpers that rename, strip, import and align
''' nodes, and helpers that report where a node stands in its tree. Several tests chain calls on one
''' document, so later assertions depend on the earlier changes.
''' </summary>
Public Class XPathTests

    <Fact>
    Public Sub J16_EvalXPATH_FillsParametersAndWorksOutBrackets()
        Dim lArgs As New Hashtable From {{"@(row)", "3"}}
        ' "@(row)" is replaced from the hashtable with 3, giving 3+1=4; 2*2-1 gives 3; the
        ' [@n='a'] predicate is not arithmetic and passes through unchanged.
        Assert.Equal("x/item[4]/y[@n='a'][3]", BExXMLShared.EvalXPATH("x/item[@(row)+1]/y[@n='a'][2*2-1]", lArgs))
        ' 1-3*2 gives 1-6=-5, so multiplication binds before subtraction.
        Assert.Equal("item[-5]", BExXMLShared.EvalXPATH("item[1-3*2]", Nothing))
        Assert.Equal("item[1]", BExXMLShared.EvalXPATH("item[1-3*0]", Nothing))
        Assert.Equal("item[-6]", BExXMLShared.EvalXPATH("item[-3*2]", Nothing))
        Assert.Equal("item[8]", BExXMLShared.EvalXPATH("item[2*(3+1)]", Nothing))
        ' 5-3+1 gives 3, not 5-4=1, so + and - are applied left to right; 1-2-3 below gives -4 the
        ' same way.
        Assert.Equal("item[3]", BExXMLShared.EvalXPATH("item[5-3+1]", Nothing))
        Assert.Equal("item[-4]", BExXMLShared.EvalXPATH("item[1-2-3]", Nothing))
    End Sub

    Private Shared Function Doc(ByVal iXml As String) As XmlDocument
        Dim lDoc As New XmlDocument : lDoc.LoadXml(iXml) : Return lDoc
    End Function

    <Fact>
    Public Sub J15_SetXPATHCreating_CreatesPathAndSetsValue()
        Dim lDoc As XmlDocument = Doc("<r xmlns:bi='urn:bi'><a><v/></a></r>")
        Dim lNs As New XmlNamespaceManager(lDoc.NameTable) : lNs.AddNamespace("bi", "urn:bi")
        Dim lR As XmlElement = lDoc.DocumentElement
        ' The missing b is created with the k attribute taken from its predicate, and the value
        ' "<x y='1'/>" ends up as parsed child markup under c rather than as text.
        BExXMLShared.SetXPATHCreating(lR, lNs, "a/b[@k='1']/c", "<x y='1'/>")
        ' No item exists yet, so item[2] creates two item elements and sets v only on the second.
        BExXMLShared.SetXPATHCreating(lR, lNs, "a/item[2]/@v", "z")
        BExXMLShared.SetXPATHCreating(lR, lNs, "a/@v", "1")
        ' The bi prefix resolves through lNs, and "a < b" is not well-formed markup, so it is
        ' stored as text and serialised as &lt;.
        BExXMLShared.SetXPATHCreating(lR, lNs, "bi:n/bi:m", "a < b")
        Assert.Equal("<r xmlns:bi=""urn:bi""><a v=""1""><v /><b k=""1""><c><x y=""1"" /></c></b><item /><item v=""z"" /></a><bi:n><bi:m>a &lt; b</bi:m></bi:n></r>", lDoc.OuterXml)

        ' IfDistinct returns False and leaves the node alone when the value already matches, and
        ' True when it writes a new one.
        Assert.False(BExXMLShared.SetXPATHCreatingIfDistinct(lR, lNs, "a/item[2]/@v", "z"))
        Assert.True(BExXMLShared.SetXPATHCreatingIfDistinct(lR, lNs, "a/item[2]/@v", "w"))
        Assert.Equal("w", lR.SelectSingleNode("a/item[2]/@v").Value)
        Assert.Same(lR.SelectSingleNode("a/v"), BExXMLShared.SetXPATHCreatingElement(lR, lNs, "a/v"))
        ' An attribute path yields Nothing from SetXPATHCreatingElement, while an existing element
        ' path returns the existing node itself.
        Assert.Null(BExXMLShared.SetXPATHCreatingElement(lR, lNs, "a/@w"))
        Assert.Equal("g", BExXMLShared.MakeNodeSafe(lDoc, lNs, "/r/a/g").Name)
        ' The predicate [x] is neither a position nor an @attr comparison, and MakeNodeSafe
        ' rejects it with FormatException.
        Assert.Throws(Of FormatException)(Function() BExXMLShared.MakeNodeSafe(lDoc, lNs, "r/b[x]"))

        ' The leading slash is dropped, leaving three steps: a, b[@k='1'][2] and @c.
        Dim lPath As New BExXMLShared.BExXPath("/a/b[@k='1'][2]/@c")
        Assert.Equal(3, lPath.Length)
        Assert.Equal("a/b[@k='1'][2]/@c", lPath.Substring(0))
        Assert.Equal(2, lPath(1).CollectionCount)
        ' The expanded form rewrites each step name as param[@name='...'] and keeps the position
        ' predicate [2].
        Assert.Equal("param[@name='a']/param[@name='b'][2]", lPath.SubstringExpanded(0, 1))
    End Sub

    <Fact>
    Public Sub J17_ReadTypedValues()
        Dim lEl As XmlElement = Doc("<v b='true' i='12' s='' x='1'><n>5</n><row><F>X</F><G>7</G><H>y</H></row></v>").DocumentElement
        Assert.True(BExXMLShared.ParseBoolVal(lEl, "@b", Nothing, False))
        ' The value '1' reads as False here, so only the text "true" in the document gives True.
        Assert.False(BExXMLShared.ParseBoolVal(lEl, "@x", Nothing, False))
        Assert.Equal(12, BExXMLShared.ParseIntVal(lEl, "@i", Nothing, 0))
        ' "[" is not a valid XPath, and the default -1 is returned instead of an exception.
        Assert.Equal(-1, BExXMLShared.ParseIntVal(lEl, "[", Nothing, -1))
        ' An attribute that is present but empty returns "", and only a missing attribute returns
        ' the default.
        Assert.Equal("", BExXMLShared.ParseStringVal(lEl, "@s", Nothing, "d"))
        Assert.Equal("d", BExXMLShared.ParseStringVal(lEl, "@none", Nothing, "d"))
        Assert.True(BExXMLShared.ParseAttrBoolVal(lEl, "b", False))
        Assert.Equal(3, BExXMLShared.ParseAttrIntVal(lEl, "s", 3))
        Assert.Equal("d", BExXMLShared.ParseAttrStringVal(lEl, "none", "d"))
        Assert.Equal("5", BExXMLShared.GetXPATHValueOrDBNULL(lEl, Nothing, "n"))
        Assert.Equal(DBNull.Value, BExXMLShared.GetXPATHValueOrDBNULL(lEl, Nothing, "none"))

        Dim lRow As XmlElement = lEl("row")
        Assert.Equal("7", BExXMLShared.ABAPXML.GetChildValue(lRow, "G"))
        Assert.Equal("", BExXMLShared.ABAPXML.GetChildValue(lRow, "Z"))
        Assert.Equal(7, BExXMLShared.ABAPXML.GetChildValueInt(lRow, "G", 0))
        ' Non-numeric "y" falls back to the default 4; for booleans "X" reads True, "y" reads
        ' False, and a missing child gives the default.
        Assert.Equal(4, BExXMLShared.ABAPXML.GetChildValueInt(lRow, "H", 4))
        Assert.True(BExXMLShared.ABAPXML.GetChildValueBool(lRow, "F", False))
        Assert.False(BExXMLShared.ABAPXML.GetChildValueBool(lRow, "H", True))
        Assert.True(BExXMLShared.ABAPXML.GetChildValueBool(lRow, "Z", True))
    End Sub

    <Fact>
    Public Sub J18_RestructureNodes()
        Dim lDoc As XmlDocument = Doc("<r xmlns:u='urn:u'><!--c1--><a k='1'>x<b/><!--c2--></a><u:c/><e>keep<f/></e></r>")
        Dim lR As XmlElement = lDoc.DocumentElement
        Dim lRenamed As XmlElement = BExXMLShared.renameElement(lR("a"), "u", "aa", "urn:u")
        ' Only comments inside the renamed element are removed; c1, a sibling under r, survives.
        BExXMLShared.StripCommentsBelow(lRenamed)
        Assert.Equal("<r xmlns:u=""urn:u""><!--c1--><u:aa k=""1"">x<b /></u:aa><u:c /><e>keep<f /></e></r>", lR.OuterXml)
        ' The following assertion shows that c1, which lies outside lRenamed, is gone after this
        ' call too.
        BExXMLShared.StripComments(lRenamed)
        ' Elements in urn:u are rebound to prefix v, each with its own xmlns:v, while the root
        ' keeps its xmlns:u declaration.
        BExXMLShared.ForcePrefix(lDoc, "v", "urn:u")
        ' e is replaced by its children "keep" and f, so LastChild becomes f, which then turns
        ' into the text "T", giving "keepT".
        BExXMLShared.StripNode(lR("e"))
        BExXMLShared.replaceWithTextNode(lR.LastChild, "T")
        Assert.Equal("<r xmlns:u=""urn:u""><v:aa k=""1"" xmlns:v=""urn:u"">x<b /></v:aa><v:c xmlns:v=""urn:u"" />keepT</r>", lR.OuterXml)

        Dim lOther As XmlDocument = Doc("<o z='9'>ot<p/></o>")
        ' lOther is unchanged afterwards, so the import, replaceNode and append below all insert
        ' copies; replaceNode swaps the imported o at the front for a copy of p.
        BExXMLShared.importAsFirstChild(lR, lOther.DocumentElement)
        BExXMLShared.replaceNode(lR.FirstChild, lOther.DocumentElement("p"))
        BExXMLShared.CopyExternalNodeAndAddBelow(lR, lOther.DocumentElement)
        BExXMLShared.RemoveXPathNodes(lDoc, Nothing, "//b|//@k")
        Assert.Equal("<r xmlns:u=""urn:u""><p /><v:aa xmlns:v=""urn:u"">x</v:aa><v:c xmlns:v=""urn:u"" />keepT<o z=""9"">ot<p /></o></r>", lR.OuterXml)
        Assert.Equal("<o z=""9"">ot<p /></o>", lOther.OuterXml)

        Dim lTarget As XmlElement = lDoc.CreateElement("tg")
        lTarget.SetAttribute("old", "1") : lTarget.AppendChild(lDoc.CreateElement("old"))
        ' The old attribute and the old child are replaced; only element children are copied, so
        ' the text "ot" is not carried over.
        BExXMLShared.AlignElementAttributes(lTarget, lOther.DocumentElement)
        BExXMLShared.AlignChildren(lTarget, lOther.DocumentElement)
        Assert.Equal("<tg z=""9""><p /></tg>", lTarget.OuterXml)
        BExXMLShared.removeAllChildren(lR)
        Assert.False(lR.HasChildNodes)
        ' Indentation uses two spaces and Environment.NewLine between lines.
        Assert.Equal("<o z=""9"">" & Environment.NewLine & "  <x />" & Environment.NewLine & "</o>", BExXMLShared.IndentString(Doc("<o z='9'><x/></o>")))
    End Sub

    <Fact>
    Public Sub J19_WhereNodeStands()
        Dim lDoc As XmlDocument = Doc("<r><a/><b/><a><c/><c/></a></r>")
        Dim lC2 As XmlNode = lDoc.DocumentElement.ChildNodes(2).ChildNodes(1)
        ' Positions count only siblings with the same name, so the second a is a[2] even though b
        ' stands between them; passing the root makes the path relative to it.
        Assert.Equal("r[1]/a[2]/c[2]", BExXMLShared.ConstructXPATH(lC2, Nothing))
        Assert.Equal("a[2]/c[2]", BExXMLShared.ConstructXPATH(lC2, lDoc.DocumentElement))
        Assert.True(BExXMLShared.isParentOrSelfOf(lDoc.DocumentElement, lC2))
        Assert.False(BExXMLShared.isParentOrSelfOf(lC2, lDoc.DocumentElement))

        Dim lDetached As XmlElement = lDoc.CreateElement("z")
        lDetached.AppendChild(lDoc.CreateElement("y"))
        Assert.True(BExXMLShared.isDocumentNode(lC2))
        ' y counts as detached because its top ancestor z was never attached to the document, even
        ' though lDoc owns it.
        Assert.True(BExXMLShared.isDetachedNode(lDetached.FirstChild))
        Assert.True(BExXMLShared.isSameSubtreeNodes(lC2, lDoc.DocumentElement))
        Assert.True(BExXMLShared.isDistinctSubtreeNodes(lC2, lDetached))
        ' getDocumentNode still finds the owning document for a detached node, while
        ' getSubTreeRootNode stops at the top of the detached fragment.
        Assert.Same(lDoc, BExXMLShared.getDocumentNode(lDetached))
        Assert.Same(lDetached, BExXMLShared.getSubTreeRootNode(lDetached.FirstChild))
        ' The whitespace text and the comment are skipped to reach the first element child.
        Assert.Equal("q", BExXMLShared.getFirstElementChildNode(Doc("<p> t <!--c--><q/></p>").DocumentElement).Name)
    End Sub

End Class
