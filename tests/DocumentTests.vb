''' <summary>
''' Checks how BExXMLDoc loads files, text and readers, keeps documents in the shared BExXThree
''' cache and writes them out. Each test runs on a fresh root folder that RootedTest sets as
''' CurrentRootFN, so keys such as "a.xml" name files under it. Load errors are expected as
''' BExXMLServiceException with the original exception inside, and ErrorHTML reports the last one.
''' The cache is shared state: one test replaces and removes its entries, and another runs in a
''' separate application domain with a registry value set.
''' </summary>
Public Class DocumentTests
    Inherits RootedTest

    <Fact>
    Public Sub J1_LoadFile_TakesDocTypeFromExtensionAndCaches()
        ' The extensions pick the type: ".xsl" gives XSL, ".HTM" gives HTML despite its case, and
        ' ".txt" falls back to XML.
        Put("in/a.xsl", "<x/>") : Put("in/b.HTM", "<html/>") : Put("in/c.txt", "<c/>")
        Dim lXsl As New BExXMLDoc : lXsl.LoadFile("in/a.xsl")
        Dim lHtml As New BExXMLDoc : lHtml.LoadFileFN(Path.Combine(Root, "in/b.HTM"))
        Dim lXml As New BExXMLDoc : lXml.Load("in/c.txt")
        Assert.Equal(BExXMLDoc.XMLDocType.XSL, lXsl.DocType)
        Assert.Equal(BExXMLDoc.XMLDocType.HTML, lHtml.DocType)
        Assert.Equal(BExXMLDoc.XMLDocType.XML, lXml.DocType)
        ' LoadFile caches the document under its key, so a later Document call returns the same
        ' instance.
        Assert.Same(lXsl, BExXThree.Document("in/a.xsl"))
        Assert.Equal("<c />", New BExXMLDoc(lXml.DocumentElement).OuterXml)
        Dim lRead As New BExXMLDoc : lRead.Load(XmlReader.Create(New StringReader("<r/>")))
        Assert.Equal("<r />", lRead.OuterXml)
        ' An unclosed element read through an XmlReader also arrives wrapped, not as a bare
        ' XmlException.
        Assert.Throws(Of BExXMLServiceException)(Sub() lRead.Load(XmlReader.Create(New StringReader("<r>"))))
    End Sub

    <Fact>
    Public Sub J1_MalformedFile_ReachesStdExceptionAndErrorPage()
        Put("broken.xml", "<a><b></a>")
        Dim lFn As String = Path.Combine(Root, "broken.xml")
        ' The three entry points take a full name, a key to Load and a key to LoadFile; each must
        ' report the error in the same form.
        Dim lLoads As New List(Of Action) From {
            Sub() Call New BExXMLDoc().LoadFileFN(lFn), Sub() Call New BExXMLDoc().Load("broken.xml"),
            Sub() Call New BExXMLDoc().LoadFile("broken.xml")}
        For Each lLoad As Action In lLoads
            Dim lEx As BExXMLServiceException = Assert.Throws(Of BExXMLServiceException)(lLoad)
            Assert.Contains("XMLException", lEx.Message)
            Assert.Contains("Filename=", lEx.Message)
            Assert.Contains("broken.xml", lEx.Message)
            Assert.IsType(Of XmlException)(lEx.InnerException)
        Next
        ' The last failure was a load by key, yet the page shows the resolved full file name.
        Dim lHtml As String = BExXThree.ErrorHTML()
        Assert.Contains("Filename=" & lFn, lHtml)
        Assert.Contains("Inner Exception", lHtml)
        ' A missing file is reported and not cached as an empty document.
        For Each lLoad As Action In {Sub() Call New BExXMLDoc().LoadFile("missing.xml"), Sub() Call New BExXMLDoc().Load("missing.xml"),
                                     Sub() Call New BExXMLDoc().LoadFileFN(Path.Combine(Root, "missing.xml"))}
            Assert.IsType(Of FileNotFoundException)(Assert.Throws(Of BExXMLServiceException)(lLoad).InnerException)
        Next
        Assert.False(BExXThree.XMLDocs.ContainsKey("missing.xml"))
    End Sub

    <Fact>
    Public Sub J2_DocumentCache_LoadsOnceSharesReplacesAndRemoves()
        Put("a.xml", "<a/>")
        ' The first request reads the file and caches it; OrigOnDisk marks that it came from disk.
        Dim lA As BExXMLDoc = BExXThree.Document("a.xml")
        Assert.Same(lA, BExXThree.XMLDocs.ItemSafe("a.xml"))
        Assert.True(lA.OrigOnDisk)

        Dim lNew As New BExXMLDoc : lNew.LoadXml("<n/>")
        ' A document without a URN gets a scratch key of the form GetScratchFilename makes.
        lNew.ToCacheIfNeeded()
        Assert.StartsWith("scratch/scratch", lNew.URN)
        Assert.Same(lNew, BExXThree.Document(lNew.URN))
        lNew.ToCache("k")
        Assert.Same(lNew, BExXThree.Document("k"))
        ' AssureCached caches under the URN that SetUrn gave.
        lNew.SetUrn("k2") : lNew.AssureCached()
        Assert.Same(lNew, BExXThree.Document("k2"))

        ' Assigning to the cache replaces the entry read from a.xml.
        BExXThree.Document("a.xml") = lNew
        Assert.Same(lNew, BExXThree.Document("a.xml"))
        lNew.RemoveFromCache("a.xml")
        ' With the entry removed, the key is read from disk again: a new instance with the file's
        ' content.
        Dim lReloaded As BExXMLDoc = BExXThree.Document("a.xml")
        Assert.NotSame(lA, lReloaded)
        Assert.Equal("<a />", lReloaded.OuterXml)
        BExXThree.RemoveDocument("k")
        Assert.False(BExXThree.XMLDocs.ContainsKey("k"))
    End Sub

    <Fact>
    Public Sub J2_AlwaysReloadFiles_GivesFreshInstanceEachCall()
        Put("a.xml", "<a/>")
        ' The switch is read once, by the first use of the cache, so it is tried in a new domain.
        Dim lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("BEX")
        ' The value is a string; RegistryGetBool reads values of this form through
        ' Boolean.TryParse.
        lKey.SetValue("AlwaysReloadFiles", "True") : lKey.Flush()
        Dim lDomain As AppDomain = AppDomain.CreateDomain("reload", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' CurrentRootFN is shared state of each domain, so the new domain gets the root
            ' through domain data.
            lDomain.SetData("root", Root)
            lDomain.DoCallBack(AddressOf LoadTwice)
            Assert.False(CBool(lDomain.GetData("same")))
        Finally
            ' The value is removed and the domain unloaded even when the assert fails; False keeps
            ' DeleteValue from throwing if the value is gone.
            lKey.DeleteValue("AlwaysReloadFiles", False)
            AppDomain.Unload(lDomain)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so the delegate carries no test instance into the other domain.
    ''' </summary>
    Private Shared Sub LoadTwice()
        BExCommon.BExFileServices.CurrentRootFN = CStr(AppDomain.CurrentDomain.GetData("root"))
        AppDomain.CurrentDomain.SetData("same", BExXThree.Document("a.xml") Is BExXThree.Document("a.xml"))
    End Sub

    <Fact>
    Public Sub J3_WriteOut_FilesUrlAndStrings()
        Dim lDoc As New BExXMLDoc : lDoc.LoadXml("<a><b>1</b></a>")
        lDoc.ToFile("out/i.xml")
        ' False writes the markup as it is; the call without it writes the indented form of
        ' lIndented.
        lDoc.ToFile("out/f.xml", False)
        lDoc.ToFileFN(Path.Combine(Root, "out/fn.xml"), False)
        Dim lIndented As String = "<a>" & vbCrLf & "  <b>1</b>" & vbCrLf & "</a>"
        Assert.Equal(lIndented.Replace(vbCrLf, Environment.NewLine), File.ReadAllText(Path.Combine(Root, "out/i.xml")))
        Assert.Equal("<a><b>1</b></a>", File.ReadAllText(Path.Combine(Root, "out/f.xml")))
        Assert.Equal("<a><b>1</b></a>", File.ReadAllText(Path.Combine(Root, "out/fn.xml")))
        Assert.Equal("file://" & Path.Combine(Root, "u/x.xml"), lDoc.AsLocalURL("u/x.xml"))
        ' Without a key the URL names a file that exists once the call returns.
        Assert.True(File.Exists(New Uri(lDoc.AsLocalURL()).LocalPath))

        Assert.Equal("<a><b>1</b></a>", lDoc.ToString)
        Assert.Equal("<a><b>1</b></a>", lDoc.ToHTMLString)
        ' NiceHTML is shared, so the Finally turns it off again for the other tests.
        BExXThree.NiceHTML = True
        Try
            Assert.Equal(lDoc.ToIndentString, lDoc.ToHTMLString)
        Finally
            BExXThree.NiceHTML = False
        End Try
        Assert.Equal(lIndented.Replace(vbCrLf, Environment.NewLine), lDoc.ToIndentString)
    End Sub

End Class
