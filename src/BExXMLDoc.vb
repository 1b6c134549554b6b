' Extends XmlDocument with a document that registers itself in the shared BExXThree document cache
' under a URN. It loads from resolved file names, with one forced reload when loading fails. It
' runs XSLT through either the .NET XslTransform or the MSXML COM processor, returning a new
' document or replacing its own content. PackXML folds helper elements of the CBINamespaceURI
' namespace into encoded attributes of neighbouring elements, and UnPackXML turns them back into
' elements, running its three steps in the reverse order of the pack. Shared helpers read and
' write packed attributes directly on mshtml elements, and EncStringQ/DecStringQ map text to four
' hex digits per character and back.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Namespace BExXMLServices


    Public Class BExXMLDoc
        Inherits System.Xml.XmlDocument

        ''' <summary>
        ''' Values are assigned explicitly and are not in declaration order: XSL is 3 and NONXML is
        ''' 4. The Load methods set XML, XSL or HTML from the file extension, and NONXML makes
        ''' ToString and ToHTMLString return Nothing.
        ''' </summary>
        Public Enum XMLDocType As Short
            HTML = 1
            XML = 2
            NONXML = 4
            XSL = 3
        End Enum

        ''' <summary>
        ''' Selects the engine in Transform. Standard and NONXML use Xsl.XslTransform and MSXML40
        ''' uses the MSXML2 template. NONXML returns the output unparsed as a BExTextDoc, while the
        ''' other two return a parsed BExXMLDoc.
        ''' </summary>
        Public Enum ENUMXSLTransformationType
            Standard
            MSXML40
            NONXML
        End Enum

        ''' <summary>
        ''' Local name of the elements that PackXML_PACKIT folds into their parent's
        ''' CPackAttributeName attribute and UnPackXML_PACKIT recreates; only elements in
        ''' CBINamespaceURI match.
        ''' </summary>
        Private Const CPackTagName = "PACKIT"
        ''' <summary>
        ''' Holds the UTF-7 encoded inner XML of removed CPackTagName elements; UnPackXML_PACKATTR
        ''' also compares it with the cUNPACKATTR marker.
        ''' </summary>
        Public Const CPackAttributeName = "SAPBWPACK"

        ''' <summary>
        ''' These switches gate the Trace.Write calls in ToFileFN and AsLocalURL; Info level on
        ''' either one enables the output.
        ''' </summary>
        Private Shared msTApp As New TraceSwitch("BEXBExXThree", "Entire Application")
        Private Shared msTPro As New TraceSwitch("General", "Entire Application")

        ''' <summary>
        ''' This attribute will be put in the outermost element (seperated from the string "sapbwhasattr" with
        ''' Unit Separator (chr 31) in the XML string.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const cPACKITATTRTagName = "PACKITATTR"
        ''' <summary>
        ''' Marker value: when the decoded CPackAttributeName text equals it, UnPackXML_PACKIT
        ''' creates no element, and UnPackXML_PACKATTR removes an attribute holding it.
        ''' </summary>
        Public Const cUNPACKATTR = "UNPACKATTR"
        ''' <summary>
        ''' Both PackXML_PACKATTR and setPackedAttributeXMLValue set this to "true" on each element
        ''' that gets a packed attribute, so UnPackXML_PACKATTR finds those elements with one XPath
        ''' query instead of testing all attributes.
        ''' </summary>
        Public Const cHASATTRPACKAttributeName = "sapbwhasattr"
        ''' <summary>
        ''' Marks an attribute value as packed; the rest of the value is the UTF-8 Base64 form of
        ''' the XML text.
        ''' </summary>
        Public Const cPACKAttrPrefix = "sapbwpack://"
        ''' <summary>
        ''' Used with Substring to strip the prefix before decoding.
        ''' </summary>
        Private Shared cPACKAttrPrefixLength As Integer = cPACKAttrPrefix.Length
        ''' <summary>
        ''' Shared by all instances and never reset, so generated names keep counting across
        ''' documents: the first unnamed PACKITATTR gets _missing_attribute_1, the next
        ''' _missing_attribute_2.
        ''' </summary>
        Private Shared missing_attribute_counter As Integer = 0

        ''' <summary>
        ''' Set on the element just before a run of PACKITPREVSIB elements; it holds the UTF-7
        ''' encoded content of the whole run.
        ''' </summary>
        Private Const CPackPrevSibAttributeName = "SAPBWPACKPREVSIB"
        Private Const CPackPrevSibTagName = "PACKITPREVSIB"
        Private Const CPackTagNamePF = "Const"
        ''' <summary>
        ''' Every pack and unpack lookup matches elements in this namespace only; elements with the
        ''' same local name in other namespaces are left untouched.
        ''' </summary>
        Private Const CBINamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp"

        ''' <summary>
        ''' Set by the Load methods from the file extension and read through DocType.
        ''' </summary>
        Private pType As XMLDocType

        ''' <summary>
        ''' LoadFile sets this to True, and the URN setter clears it whenever a different URN is
        ''' assigned.
        ''' </summary>
        Protected mOrigOnDisk As Boolean
        Public Property DocType() As XMLDocType
            Get
                DocType = pType
            End Get
            Set(ByVal Value As XMLDocType)
                pType = Value
            End Set
        End Property

        Public Property OrigOnDisk() As Boolean
            Get
                OrigOnDisk = mOrigOnDisk
            End Get
            Set(ByVal Value As Boolean)
                mOrigOnDisk = Value
            End Set
        End Property

        Protected oUrn As String
        ''' <summary>
        ''' Sets the URN without the setter's side effects: OrigOnDisk keeps its value and the cache
        ''' is not updated.
        ''' </summary>
        Public Sub SetUrn(ByVal nURN As String)
            oUrn = nURN
        End Sub

        ''' <summary>
        ''' Reading the URN has side effects. A document without one gets a scratch key ending in
        ''' .html, and the document is put into BExXThree's cache when its key is not there yet. The
        ''' setter also caches under any non-empty value.
        ''' </summary>
        Public Property URN() As String
            Get
                If oUrn Is Nothing Then
                    Me.URN = BExXThree.GetScratchKey(".html")
                End If
                If oUrn Is "" Then
                    Me.URN = BExXThree.GetScratchKey(".html")
                End If
                ' Registers only when the key is absent, so another document already cached under
                ' the same URN is not replaced by a read.
                If (Not BExXThree.XMLDocs.ContainsKey(oUrn)) Then
                    BExXThree.Document(oUrn) = Me
                End If
                URN = oUrn
            End Get
            Set(ByVal Value As String)
                ' Comparing before assigning means that setting the current URN again keeps
                ' OrigOnDisk unchanged.
                If Value <> oUrn Then 'URN changed
                    OrigOnDisk = False
                End If
                oUrn = Value
                If oUrn <> Nothing AndAlso oUrn <> "" Then
                    BExXThree.Document(oUrn) = Me
                End If
            End Set
        End Property

        Public Sub New(ByVal imp As XmlImplementation)
            MyBase.New(imp)
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' this constructor-event is buggy in the XML function library
        ''' since it automatically creates an unset default document node 
        ''' </summary>
        ''' <param name="iXMLEl"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iXMLEl As XmlElement)
            ' Built on the shared XmlImplementation, so this document shares its name table with
            ' other documents created from that implementation.
            MyBase.New(BExXThree.theXMLImplementation)
            FromElement(iXMLEl)
        End Sub
        Public Sub FromElement(ByVal iXMLElement As XmlElement)
            ' Parses the element's OuterXml, so the document holds its own copy, and later changes
            ' to the source element are not seen.
            Me.LoadXml(iXMLElement.OuterXml)
        End Sub

        ''' <summary>
        ''' Unlike the URN getter, this replaces any document already cached under the key. While
        ''' the URN is unset it does nothing, and it never creates a scratch key.
        ''' </summary>
        Public Sub AssureCached()
            If oUrn <> Nothing AndAlso oUrn <> "" Then
                BExXThree.Document(oUrn) = Me
            End If
        End Sub

        ''' <summary>
        ''' None of this class's methods raise the event; it fires only when a caller invokes
        ''' RaiseAfterChange.
        ''' </summary>
        Public Event AfterChange(ByVal sender As Object, ByVal args As EventArgs)

        Public Sub RaiseAfterChange()
            RaiseEvent AfterChange(Me, Nothing)
        End Sub
        ''' <summary>
        ''' Only stored and returned here; no method in this class reads the flag.
        ''' </summary>
        Private mMassUpdateInProgress As Boolean = False
        Public Property MassUpdateInProgress() As Boolean
            Get
                Return mMassUpdateInProgress
            End Get
            Set(ByVal Value As Boolean)
                mMassUpdateInProgress = Value
            End Set
        End Property

        Private Function Append(ByVal iName As String, ByVal iDoc As BExXMLDoc) As BExXMLDoc
            MsgBox("append not implemented!")
        End Function

        ''' <summary>
        ''' Loads from the path exactly as given, without ResolveFilename. Unlike LoadFile it leaves
        ''' the URN, OrigOnDisk and the cache alone and sets only the document type.
        ''' </summary>
        Public Sub LoadFileFN(ByVal fullfn As String)
            Try
                MyBase.Load(fullfn)
            Catch fnfex As System.IO.FileNotFoundException
                BExTrace.Write("FileNotFoundException Filename:" & fnfex.FileName & " " & fnfex.ToString)
                ' A failed load is retried once, only if ForceReloadFileFN reports success. An
                ' exception from the retry propagates to the caller; without a retry the missing
                ' file is reported.
                If BExFileServices.ForceReloadFileFN(fullfn) Then MyBase.Load(fullfn) Else BExXThree.StdException("FileNotFoundException", fnfex, fullfn)
            Catch xmlex As System.Xml.XmlException
                BExTrace.Write("XMLException Filename:" & fullfn & " " & xmlex.ToString)
                If BExFileServices.ForceReloadFileFN(fullfn) Then MyBase.Load(fullfn)
                BExXThree.StdException("XMLException", xmlex, fullfn)
            End Try
            ' The extension checks run in order and ignore case. A file ending in .HTM gives HTML,
            ' and any extension other than .xsl, .html or .htm gives XML.
            pType = XMLDocType.XML
            If fullfn.ToLower.EndsWith(".xsl") Then pType = XMLDocType.XSL
            If fullfn.ToLower.EndsWith(".html") Then pType = XMLDocType.HTML
            If fullfn.ToLower.EndsWith(".htm") Then pType = XMLDocType.HTML
        End Sub

        ''' <summary>
        ''' Resolves the name before loading but stores the unresolved name as the URN, so the cache
        ''' key is the name the caller used and not the resolved path.
        ''' </summary>
        Public Sub LoadFile(ByVal fnx As String)
            Dim fn As String = BExFileServices.ResolveFilename(fnx)
            Try
                MyBase.Load(fn)
            Catch fnfex As System.IO.FileNotFoundException
                BExTrace.Write("FileNotFoundException Filename:" & fnfex.FileName & " " & fnfex.ToString)
                ' A missing file is loaded once more only when ForceReloadFile reports success; an
                ' exception from that second load reaches the caller.
                If BExFileServices.ForceReloadFile(fn) Then MyBase.Load(fn) Else BExXThree.StdException("FileNotFoundException", fnfex, fn)
            Catch xmlex As System.Xml.XmlException
                BExTrace.Write("XMLException Filename:" & fn & " " & xmlex.ToString)
                If BExFileServices.ForceReloadFile(fn) Then MyBase.Load(fn)
                BExXThree.StdException("XMLException", xmlex, fn)
            End Try
            pType = XMLDocType.XML
            If fn.ToLower.EndsWith(".xsl") Then pType = XMLDocType.XSL
            If fn.ToLower.EndsWith(".html") Then pType = XMLDocType.HTML
            If fn.ToLower.EndsWith(".htm") Then pType = XMLDocType.HTML

            ' Assigns oUrn directly instead of through the URN setter, which would reset
            ' OrigOnDisk to False for a new name. AssureCached then registers the document.
            OrigOnDisk = True
            oUrn = fnx
            Me.AssureCached()
        End Sub

        ''' <summary>
        ''' Hides XmlDocument.Load(String) so that names are resolved before loading. Setting the
        ''' URN through the property caches the document under the unresolved name, and OrigOnDisk
        ''' turns False when that name differs from the previous URN.
        ''' </summary>
        Public Overloads Sub Load(ByVal fn As String)
            Try
                MyBase.Load(BExFileServices.ResolveFilename(fn))
            Catch fnfex As System.IO.FileNotFoundException
                BExTrace.Write("FileNotFoundException Filename:" & fnfex.FileName & " " & fnfex.ToString)
                If BExFileServices.ForceReloadFile(fn) Then MyBase.Load(BExFileServices.ResolveFilename(fn)) Else BExXThree.StdException("FileNotFoundException", fnfex, fn)
            Catch xmlex As System.Xml.XmlException
                BExTrace.Write("XMLException Filename:" & fn & " " & xmlex.ToString)
                If BExFileServices.ForceReloadFile(fn) Then MyBase.Load(BExFileServices.ResolveFilename(fn))
                BExXThree.StdException("XMLException", xmlex, fn)
            End Try
            Me.URN = fn
            pType = XMLDocType.XML
            If fn.ToLower.EndsWith(".xsl") Then pType = XMLDocType.XSL
            If fn.ToLower.EndsWith(".html") Then pType = XMLDocType.HTML
            If fn.ToLower.EndsWith(".htm") Then pType = XMLDocType.HTML
        End Sub

        ''' <summary>
        ''' The reader is closed only after a successful load. An XSLT or XML error is traced and
        ''' passed to StdException instead of being thrown as BExXMLServiceException.
        ''' </summary>
        Public Overloads Sub Load(ByVal iXMLreader As XmlReader)
            Try
                MyBase.Load(iXMLreader)
                iXMLreader.Close()
            Catch e As Xsl.XsltException 'catch from xsl:msg
                BExTrace.WriteException("xsl.xsltException:", e)
                BExXThree.StdException("XMLException", e, "")
            Catch e As XmlException
                BExTrace.WriteException("XMLException Filename:", e)
                BExXThree.StdException("XMLException", e, "")
            End Try
        End Sub

        ''' <summary>
        ''' Loads the XML written to the writer, as Transform(xsl, args, TextWriter) returns it; a
        ''' StringWriter gives back what was written through ToString.
        ''' </summary>
        Public Sub FromWriter(ByVal i As TextWriter)
            ' Flushing first makes any buffered output part of the text returned by ToString.
            i.Flush()
            Me.LoadXml(i.ToString)

        End Sub

        ''' <summary>
        ''' Applies iXSL to this document and returns a new document, leaving this one unchanged.
        ''' Compile and run errors from each engine are traced and rethrown as
        ''' BExXMLServiceException wrapping the original exception.
        ''' </summary>
        Public Overloads Function Transform(ByVal iXSL As XmlDocument, ByVal iArgs As BExXSLTArgumentList, Optional ByVal iNonXML As ENUMXSLTransformationType = ENUMXSLTransformationType.Standard) As BExXMLDoc
            Select Case iNonXML
                Case ENUMXSLTransformationType.Standard
                    'Create the CompiledTransform object
                    Dim loXslt As New Xsl.XslTransform
                    ' The resolver is built from the argument list and used twice: while
                    ' compiling, for xsl:include and xsl:import, and while running, for document()
                    ' calls.
                    Dim resolver As XmlResolver = BExXThree.theResolver(iArgs.XsltArgs)
                    Try
                        loXslt.Load(iXSL, resolver, Me.GetType.Assembly.Evidence)
                    Catch e As XsltCompileException
                        BExTrace.Write(e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    End Try
                    Dim loReader As XmlReader
                    Try
                        loReader = loXslt.Transform(Me, iArgs.XsltArgs, resolver)
                    Catch e As XsltException
                        BExTrace.Write(e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    Catch e As Exception
                        BExTrace.Write("Unknown Exception: " & e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    End Try
                    ' Loading the reader into a fresh BExXMLDoc also closes it. The new document
                    ' has no URN, and its DocType is not set.
                    Dim loDoc As New BExXMLDoc : loDoc.Load(loReader) : Return loDoc
                Case ENUMXSLTransformationType.MSXML40
                    Dim lsStr As String
                    ' Both documents are serialized with OuterXml and reparsed into free-threaded
                    ' MSXML DOMs, the document type the template's stylesheet property works with.
                    Dim loXslt As MSXML2.XSLTemplate30Class = New MSXML2.XSLTemplate30Class
                    Dim loProc As MSXML2.IXSLProcessor

                    Dim loINDoc As MSXML2.FreeThreadedDOMDocument30Class = New MSXML2.FreeThreadedDOMDocument30Class
                    Dim loXSLDoc2 As MSXML2.FreeThreadedDOMDocument30Class
                    Try
                        loINDoc.loadXML(Me.OuterXml)
                        loXSLDoc2 = New MSXML2.FreeThreadedDOMDocument30Class
                        loXSLDoc2.loadXML(iXSL.OuterXml)
                        loXslt.stylesheet = loXSLDoc2
                        loProc = loXslt.createProcessor()
                        ' Parameters come from iArgs.Keys here, while the other branches pass
                        ' iArgs.XsltArgs to XslTransform.
                        For Each lde As DictionaryEntry In iArgs.Keys
                            Dim ParameterName As String = CStr(lde.Key)
                            ' Each parameter key must have the form "namespace:name", so "ns:p"
                            ' gives namespace "ns" and name "p". The name follows the last colon,
                            ' as a namespace URI such as "urn:ns" holds colons of its own. A key
                            ' without a colon fails on Substring, and that error is wrapped below.
                            Dim lSep As Integer = ParameterName.LastIndexOf(":")
                            Dim [NameSpace] As String = ParameterName.Substring(0, lSep)
                            ParameterName = ParameterName.Substring(lSep + 1)
                            loProc.addParameter(ParameterName, lde.Value, [NameSpace])
                        Next
                        loProc.input = loINDoc
                        loProc.Transform()

                        ' The output string is parsed by LoadXml below, so the stylesheet must
                        ' produce well-formed XML, and a parse error there is not wrapped.
                        lsStr = loProc.output
                    Catch e As XsltException
                        BExTrace.Write(e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    Catch e As Exception
                        BExTrace.Write("Unknown Exception: " & e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    End Try
                    Dim loDoc As New BExXMLDoc
                    loDoc.LoadXml(lsStr)
                    Return loDoc
                Case ENUMXSLTransformationType.NONXML
                    Dim loXslt As New Xsl.XslTransform
                    Dim resolver As XmlResolver = BExXThree.theResolver(iArgs.XsltArgs)
                    Try
                        loXslt.Load(iXSL, resolver, Me.GetType.Assembly.Evidence)
                    Catch e As XsltCompileException
                        BExTrace.Write(e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    End Try
                    Dim loReaderWriter As StringWriter
                    Try
                        ' Output is collected in a StringWriter and wrapped in a BExTextDoc
                        ' without parsing, so text or HTML that is not well-formed XML is kept.
                        loReaderWriter = New StringWriter
                        loXslt.Transform(Me, iArgs.XsltArgs, loReaderWriter, resolver)
                    Catch e As XsltException
                        BExTrace.Write(e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    Catch e As Exception
                        BExTrace.Write("Unknown Exception: " & e.ToString)
                        Throw New BExXMLServiceException(e.ToString, e)
                    End Try
                    Dim loDoc As New BExTextDoc(loReaderWriter)
                    Return loDoc
            End Select
        End Function

        ''' <summary>
        ''' Writes the result to the caller's writer and returns that same writer, so it can be
        ''' passed on, for instance to FromWriter. No errors are caught or wrapped here.
        ''' </summary>
        Public Overloads Function Transform(ByVal iXSL As XmlDocument, ByVal iArgs As XsltArgumentList, ByVal w As TextWriter) As TextWriter
            'Create the CompiledTransform object
            Dim loXslt As New Xsl.XslTransform
            Dim lResolver As XmlResolver = BExXThree.theResolver(iArgs)
            loXslt.Load(iXSL, lResolver, Me.GetType.Assembly.Evidence)
            loXslt.Transform(Me, iArgs, w, lResolver)
            Return w
        End Function


        ''' <summary>
        ''' Serializes the result through an XmlTextWriter into a string and reparses it into this
        ''' document. The content is replaced, while DocType, URN and the cache entry stay. Errors
        ''' propagate unwrapped.
        ''' </summary>
        Public Function TransformInplace2(ByVal iXSL As XmlDocument, ByVal iArgs As XsltArgumentList) As BExXMLDoc
            'Create the CompiledTransform object
            Dim loXslt As New Xsl.XslTransform
            Dim lResolver As XmlResolver = BExXThree.theResolver(iArgs)
            loXslt.Load(iXSL, lResolver, Me.GetType.Assembly.Evidence)
            'Transform the file.
            Dim loSW As New StringWriter
            Dim loXTW As New Xml.XmlTextWriter(loSW)
            loXslt.Transform(Me, iArgs, loXTW, lResolver)
            Me.LoadXml(loSW.GetStringBuilder.ToString)
            'Store the tranform in place
            Return Me
        End Function

        ''' <summary>
        ''' The transform reads a separate copy parsed from ToIndentString and not this document.
        ''' Me.Load clears and refills this document from the result reader, while the transform
        ''' still reads from its source as that reader is consumed.
        ''' </summary>
        Public Function TransformInplace(ByVal iXSL As XmlDocument, ByVal iArgs As XsltArgumentList) As BExXMLDoc
            'Create the CompiledTransform object
            Dim loXslt As New Xsl.XslTransform
            Dim lResolver As XmlResolver = BExXThree.theResolver(iArgs)
            Try
                loXslt.Load(iXSL, lResolver, Me.GetType.Assembly.Evidence)
            Catch e As XsltCompileException
                BExTrace.Write(e.ToString)
                Throw New BExXMLServiceException(e.ToString, e)
            End Try
            Dim loDoc As New XmlDocument(BExXThree.theXMLImplementation)
            loDoc.LoadXml(ToIndentString)
            Dim loReader As XmlReader
            'Transform the file.
            Try
                loReader = loXslt.Transform(loDoc, iArgs, lResolver)
            Catch e As XsltException
                BExTrace.Write(e.ToString)
                Throw New BExXMLServiceException(e.ToString, e)
            Catch e As Exception
                BExTrace.Write("Unknown Exception: " & e.ToString)
                Throw New BExXMLServiceException(e.ToString, e)
            End Try
            ' Load(XmlReader) reports load errors through StdException and does not throw
            ' BExXMLServiceException.
            Me.Load(loReader)
            'Store the tranform in place
            Return Me
        End Function

        ''' <summary>
        ''' Runs the named rule on this document, then loads the result's InnerXml, obtained through
        ''' the overridden ToString, back into this document.
        ''' </summary>
        Public Function TransformInplaceByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
            Dim lRC As BExXMLDoc = TransformByRule(iXSLRule, iArgs)
            Me.LoadXml(lRC.ToString)
            Return Me
        End Function

        ''' <summary>
        ''' Runs the rule with no source document. A missing argument list is replaced by an empty
        ''' one, so ExecuteRule always receives a list.
        ''' </summary>
        Public Shared Function FactoryFromTransformByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
            If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
            Return BExXThree.ExecuteRule(iXSLRule, Nothing, iArgs, False)
        End Function

        ''' <summary>
        ''' Same as FactoryFromTransformByRule, but returns the rule's output as an unparsed
        ''' BExTextDoc.
        ''' </summary>
        Public Shared Function FactoryTransformByRuleNONXML(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExTextDoc
            If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
            Return BExXThree.ExecuteRuleNONXML(iXSLRule, Nothing, iArgs)
        End Function

        ''' <summary>
        ''' Passes this document as the rule's input and returns a new document, leaving this one
        ''' unchanged.
        ''' </summary>
        Public Function TransformByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
            If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
            Return BExXThree.ExecuteRule(iXSLRule, Me, iArgs, False)
        End Function

        Public Function TransformByRuleNONXML(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExTextDoc
            If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
            Return BExXThree.ExecuteRuleNONXML(iXSLRule, Me, iArgs)
        End Function

        ''' <summary>
        ''' Resolves the name and delegates, so an override of ToFileFN applies to this method too.
        ''' </summary>
        Overridable Sub ToFile(ByVal fn As String, Optional ByVal iIndent As Boolean = True)
            ToFileFN(BExFileServices.ResolveFilename(fn), iIndent)
        End Sub

        Overridable Sub ToFileFN(ByVal Fullfn As String, Optional ByVal iIndent As Boolean = True)
            If msTApp.TraceInfo Or msTPro.TraceInfo Then Trace.Write("$FILE$$METHOD$$LINE$Fullfn=" & Fullfn)
            ' Missing directories are created first, and FileMode.Create then overwrites an
            ' existing file.
            BExFileServices.CreatePathFull(BExFileServices.ExtractPath(Fullfn))
            ' Output is UTF-8. The writer wraps the file stream, and its Close below closes the
            ' stream as well.
            Dim file As New XmlTextWriter(System.IO.File.Open(Fullfn, FileMode.Create), System.Text.Encoding.UTF8)
            If iIndent Then
                ' Indented output uses two spaces per level; with iIndent False the nodes are
                ' written without added whitespace.
                file.Formatting = Formatting.Indented
                file.Indentation = 2
            Else
                file.Formatting = Formatting.None
            End If
            Me.WriteTo(file)
            file.Flush()
            file.Close()
        End Sub

        ''' <summary>
        ''' Writes the document to a new temporary file name and returns that file's URL.
        ''' </summary>
        Public Function AsLocalURL() As String
            Return AsLocalURL(BExFileServices.GetTempFileName)
        End Function

        Public Function AsLocalURL(ByVal fn As String) As String
            If msTApp.TraceInfo Or msTPro.TraceInfo Then Trace.Write("$FILE$$METHOD$$LINE$")
            BExTrace.Write("Generate Local URL " & fn)
            Me.ToFile(fn)
            Return "file://" & BExFileServices.ResolveFilename(fn)
        End Function

        ''' <summary>
        ''' Goes through the URN setter, so OrigOnDisk turns False when fkey differs from the
        ''' current URN.
        ''' </summary>
        Public Sub ToCache(ByVal fkey As String)
            Me.URN = fkey
            BExXThree.Document(fkey) = Me
        End Sub
        ''' <summary>
        ''' Always assigns a fresh scratch key ending in .html, even when the document already had a
        ''' URN.
        ''' </summary>
        Public Sub ToCache()
            Me.URN = BExXThree.GetScratchKey(".html")
            BExXThree.Document(Me.URN) = Me
        End Sub
        Public Sub ToCacheIfNeeded()
            If Me.URN <> String.Empty Then Exit Sub
        End Sub


        ''' <summary>
        ''' Removes whatever is cached under fn, which need not be this document.
        ''' </summary>
        Public Sub RemoveFromCache(ByVal fn As String)
            BExXThree.RemoveDocument(fn)
        End Sub

#Region "Setters/getters"

        ''' <summary>
        ''' Hides Object.ToString with a property that returns InnerXml and not the type name; for
        ''' NONXML documents it returns Nothing.
        ''' </summary>
        Overridable Overloads Property ToString() As String
            Get
                If DocType = XMLDocType.NONXML Then
                    Return Nothing
                End If
                Return Me.InnerXml
            End Get
            Set(ByVal Value As String)
                Throw New System.Exception("not implemented")
            End Set
        End Property
        ''' <summary>
        ''' extremly slow (like .raw files)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Property ToIndentString() As String
            Get
                ' Two-space indentation into a StringWriter; the XmlTextWriter is flushed before
                ' the text is read, so no buffered output is lost.
                Dim sw As New StringWriter
                Dim xw As XmlTextWriter = New XmlTextWriter(sw)
                xw.Formatting = Formatting.Indented
                xw.Indentation = 2
                Me.WriteTo(xw)
                xw.Flush()
                ToIndentString = sw.ToString
            End Get
            Set(ByVal Value As String)
                Throw New System.Exception("not implemented")
            End Set
        End Property
        ''' <summary>
        ''' kann von Klassen überschrieben werden um enkodiertes XML oder andere InitialisierungDeklarationen auszugeben
        ''' NONXML ist Fehler, else .Outerxml
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overridable Overloads ReadOnly Property ToHTMLString() As String
            Get
                ' Gives indented output when BExXThree.NiceHTML is set and compact InnerXml
                ' otherwise.
                If DocType = XMLDocType.NONXML Then
                    Return Nothing
                End If

                If BExXThree.NiceHTML Then
                    Return Me.ToIndentString
                End If
                Return Me.InnerXml
            End Get
        End Property

#End Region

#Region "packing/unpacking/en- and decoding in XML"

        ''' <summary>
        ''' Checks if the string represents a packed Attribute
        ''' </summary>
        ''' <param name="iStr">assumed to be innerHTML until the next HTML opening tag, just that </param>
        ''' <returns>returns true if the prefix sapbwpack:// is found</returns>
        ''' <remarks></remarks>
        ''' <see>packAttribute(), unpackAttribute()</see>
        Public Shared Function isPackedAttribute(ByVal iStr As String) As Boolean
            ' Only the prefix is checked and the rest is not decoded, so a value with a corrupt
            ' payload still counts as packed.
            Return iStr.StartsWith(cPACKAttrPrefix)
        End Function
        Public Shared Function isPackedAttribute(ByVal iObj As mshtml.IHTMLElement, ByVal iAttrName As String) As Boolean
            ' A missing attribute becomes an empty string, so the check returns False instead of
            ' failing on Nothing.
            Return isPackedAttribute(If(CStr(iObj.getAttribute(iAttrName)), String.Empty))
        End Function

        ''' <summary>
        ''' this function should throw exception when attribute is corrupted.
        ''' </summary>
        ''' <param name="iPackedString">The full value of the attribute, including the URI prefix</param>
        ''' <returns>the unpacked string as valid XML or empty string if corrupted</returns>
        ''' <remarks>Output always is valid XML</remarks>
        ''' <see>packAttribute(), isPackedAttribute()</see>
        Public Shared Function unpackAttribute(ByVal iPackedString As String) As String
            ' The prefix is not checked here. Any failure, including a string shorter than the
            ' prefix where Substring throws, gives an empty string.
            Try
                Return EscapingServices.decodeUTF8Base64(iPackedString.Substring(cPACKAttrPrefixLength))
            Catch ex As Exception
                BExTrace.WriteLine("Corrupted PAcked attribute " & iPackedString)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' This function just encodes a string in UTF-8 Base64 and adds an URI prefix
        ''' </summary>
        ''' <param name="iUnPackedString">XML String that will be URI-encoded in an URI-attribute</param>
        ''' <returns>The string with the prefix</returns>
        ''' <remarks></remarks>
        Public Shared Function packAttribute(ByVal iUnPackedString As String) As String
            ' Inverse of unpackAttribute: packAttribute("<a/>") gives the prefix followed by the
            ' Base64 of the UTF-8 bytes, and unpackAttribute of that result returns "<a/>".
            Return cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(iUnPackedString)
        End Function

        ''' <summary>
        ''' WARNING: don't try to pass anything other than iObj.outerHTML, otherwise the function drops exception
        ''' </summary>
        ''' <param name="iObj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function getPackedAttributeStringValue(ByVal iObj As mshtml.IHTMLElement, ByVal iAttrName As String) As String
            ' A missing attribute becomes an empty string. Trace.Assert reports a value without
            ' the prefix to the trace listeners, and the next line still returns an empty string
            ' for it. A decode failure also gives an empty string instead of an exception.
            Dim lsStr As String = If(CStr(iObj.getAttribute(iAttrName)), String.Empty)
            Diagnostics.Trace.Assert(isPackedAttribute(lsStr))
            If Not lsStr.StartsWith(cPACKAttrPrefix) Then Return String.Empty
            Try
                lsStr = EscapingServices.decodeUTF8Base64(lsStr.Substring(cPACKAttrPrefixLength))
            Catch ex As Exception
                BExTrace.WriteLine("Corrupted PAcked attribute " & iObj.outerHTML)
                Return String.Empty
            End Try
            Return lsStr
        End Function

        ''' <summary>
        ''' An empty string stands for a missing, unpacked, corrupt or empty value and gives
        ''' Nothing. Any other decoded text is parsed, so malformed XML throws from LoadXml. The
        ''' returned element belongs to a new BExXMLDoc that is not cached.
        ''' </summary>
        Public Shared Function getPackedAttributeXMLValue(ByVal iObj As mshtml.IHTMLElement, ByVal iAttrName As String) As XmlElement
            Dim lsStr As String = getPackedAttributeStringValue(iObj, iAttrName)
            If lsStr = String.Empty Then Return Nothing
            Dim lXML As New BExXMLDoc
            lXML.LoadXml(lsStr) : Return lXML.DocumentElement
        End Function
        Public Shared Sub setPackedAttributeXMLValue(ByVal iObj As mshtml.IHTMLElement, ByVal iAttrName As String, ByVal iXMLElement As XmlElement)
            ' Nothing is passed on as an empty string, which removes the attribute.
            If iXMLElement Is Nothing Then setPackedAttributeXMLValue(iObj, iAttrName, String.Empty) : Exit Sub
            setPackedAttributeXMLValue(iObj, iAttrName, iXMLElement.OuterXml)
        End Sub
        Public Shared Sub setPackedAttributeXMLValue(ByVal iObj As mshtml.IHTMLElement, ByVal iAttrName As String, ByVal iValue As String)
            ' An empty value removes the attribute instead of writing a bare prefix; the
            ' cHASATTRPACKAttributeName marker is not touched in that case.
            If iValue = String.Empty Then iObj.removeAttribute(iAttrName) : Exit Sub
            Dim lstrValue As String = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(iValue)
            iObj.setAttribute(iAttrName, lstrValue)
            ' The marker lets UnPackXML_PACKATTR find this element once the HTML is read back as
            ' XML.
            iObj.setAttribute(cHASATTRPACKAttributeName, "true")
        End Sub

        ''' <summary>
        ''' The PACKIT step runs first. Any PACKITPREVSIB or PACKITATTR elements inside a PACKIT are
        ''' therefore encoded as part of its text and removed with it, and the later steps never see
        ''' them.
        ''' </summary>
        Public Sub PackXML()
            PackXML_PACKIT(CPackTagName)
            PackXML_PACKITPREVSIB(CPackTagName)
            PackXML_PACKATTR()
        End Sub
        ''' <summary>
        ''' Undoes the packers in reverse order. PACKIT content is restored last, so packed markers
        ''' inside it come back as stored and are not expanded by the earlier steps.
        ''' </summary>
        Public Sub UnPackXML()
            UnPackXML_PACKATTR()
            UnPackXML_PACKITPREVSIB()
            UnPackXML_PACKIT()
        End Sub

        ''' <summary>
        ''' PackXML is a method that remaps XML-structures to Attributes in order
        ''' to solve MSHTML's problem of not preserving unknown XML structure. 
        ''' PackXML_PACKIT() involves two steps:
        ''' 1) the inner XML content of all nodes of the <c><PACKIT></c> element is 
        '''    - encoded with UTF-7 in order not to collide with other SAP escaping methods
        '''    - added as an attribute to the parent element ot the enclosing <c><PACKIT></c>
        ''' 2) the now empty <c><PACKIT></c> elements are removed from the document.
        ''' </summary>
        ''' <param name="iPackStr">the name that will be used to name the now removed elements.
        ''' By default "PACKIT"</param>
        ''' <remarks>
        ''' </remarks>
        Private Sub PackXML_PACKIT(Optional ByVal iPackStr As String = CPackTagName)
            Dim loNode As XmlNode
            ' GetElementsByTagName returns a live list. The attributes are therefore set in one
            ' loop, and the elements are removed in a second loop that fetches the list again
            ' after each removal.
            Dim lNL As XmlNodeList = Me.GetElementsByTagName(CPackTagName, CBINamespaceURI)
            Dim loString As String
            For Each loNode In lNL
                loString = loNode.InnerXml
                loString = EscapingServices.EncStringUTF7(loString)
                ' Several PACKIT children of one parent write the same attribute in turn, so the
                ' parent keeps only the content of the last one. The parent must be an element; a
                ' PACKIT directly under the document node fails the cast.
                CType(loNode.ParentNode, XmlElement).SetAttribute(CPackAttributeName, loString)
            Next
            ' Removing a PACKIT also removes any PACKIT nested inside it, which is why the list is
            ' fetched again on each pass until it is empty.
            While lNL.Count > 0
                lNL.Item(0).ParentNode.RemoveChild(lNL.Item(0))
                lNL = Me.GetElementsByTagName(CPackTagName, CBINamespaceURI)
            End While
        End Sub

        ''' <summary>
        ''' members <c>cPACKITATTRTagName</c> ("PACKITATTR") are XML elements being part of our XML documents.
        ''' Such elements contain <c>&lt;attribute name="une_attribute"></c> elements, containing the values of the 
        ''' attributes that will be used to convey structural information of the original document down to
        ''' the client.
        ''' <para>
        ''' PackXML_PACKATTR() therefore involves four consecutive steps:
        ''' <list>
        ''' <code>1</code>reading of the <testso></testso>
        ''' <code>2</code>encoding of the complete content of <list></list>
        ''' <code>3</code>adding a sapbw atttribute to the parent of the desired structure
        ''' <code>4</code>removing of the structural elements themselves 
        ''' </list>
        ''' </para>
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub PackXML_PACKATTR()
            Dim loNode As XmlNode
            Dim lNL As XmlNodeList = Me.GetElementsByTagName(cPACKITATTRTagName, CBINamespaceURI)
            Dim loString As String
            Dim lsName As String

            For Each loNode In lNL

                ' GetAttribute returns an empty string when the name attribute is missing, which
                ' sends the element to the branch that generates a name.
                lsName = CType(loNode, XmlElement).GetAttribute("name")
                If lsName <> String.Empty Then
                    loString = loNode.InnerXml
                    'UTF7 is binary incompatible with the BExTableView context class which 
                    'operates on the unicode serialization of its attributes 
                    loString = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(loString)
                    If BExTrace.TrcApp.TraceVerbose Then
                        ' A collision is only reported, and only at verbose tracing; SetAttribute
                        ' below still overwrites the existing value.
                        If CType(loNode.ParentNode, XmlElement).HasAttribute(lsName) Then
                            BExTrace.WriteLine("Attribute Collision: " & lsName & vbNewLine & " Tag: " & CType(loNode.ParentNode, XmlElement).GetAttribute(lsName) & vbNewLine & " New:" & loNode.OuterXml)

                        End If
                    End If

                    CType(loNode.ParentNode, XmlElement).SetAttribute(lsName, loString)
                    CType(loNode.ParentNode, XmlElement).SetAttribute(cHASATTRPACKAttributeName, "true")
                Else
                    missing_attribute_counter += 1
                    lsName = "_missing_attribute_" & missing_attribute_counter 'just creates some name for an attribute without one.
                    loString = loNode.InnerXml
                    'UTF7 is binary incompatible with the BExTableView context class which 
                    'operates on the unicode serialization of its attributes 
                    loString = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(loString)
                    If BExTrace.TrcApp.TraceVerbose Then
                        If CType(loNode.ParentNode, XmlElement).HasAttribute(lsName) Then
                            BExTrace.WriteLine("Attribute Collision: " & lsName & vbNewLine & " Tag: " & CType(loNode.ParentNode, XmlElement).GetAttribute(lsName) & vbNewLine & " New:" & loNode.OuterXml)

                        End If
                    End If
                    CType(loNode.ParentNode, XmlElement).SetAttribute(lsName, loString)
                    CType(loNode.ParentNode, XmlElement).SetAttribute(cHASATTRPACKAttributeName, "true")
                End If
            Next
            ' The elements are removed only after all attributes are set, using the same refetch
            ' pattern as PackXML_PACKIT because the list is live.
            While lNL.Count > 0
                lNL.Item(0).ParentNode.RemoveChild(lNL.Item(0))
                lNL = Me.GetElementsByTagName(cPACKITATTRTagName, CBINamespaceURI)
            End While
        End Sub

        ''' <summary>
        ''' Packs each run of adjacent PACKITPREVSIB siblings into one attribute on the node just
        ''' before the run. For siblings E, P1, P2, the inner XML of P1 and P2 is concatenated,
        ''' UTF-7 encoded and stored on E, and then both P elements are removed.
        ''' </summary>
        Private Sub PackXML_PACKITPREVSIB(Optional ByVal iPackStr As String = CPackTagName)
            Dim loNode As XmlNode
            Dim lNL As XmlNodeList = Me.GetElementsByTagName(CPackPrevSibTagName, CBINamespaceURI)
            Dim loString As String
            Dim lsw As New StringWriter
            Dim lSibling As XmlNode
            For Each loNode In lNL

                ' Only the first element of a run is processed. Its followers are skipped here
                ' because the inner loop of the first element already collects their content.
                If Not loNode.PreviousSibling Is Nothing AndAlso loNode.PreviousSibling.LocalName = CPackPrevSibTagName _
                    AndAlso loNode.PreviousSibling.NamespaceURI = CBINamespaceURI Then Continue For
                loString = loNode.InnerXml
                lSibling = loNode.NextSibling
                ' The shared StringWriter is reset for each run by setting the length of its
                ' StringBuilder to zero.
                lsw.GetStringBuilder.Length = 0
                ' NextSibling visits every node kind, so a text or whitespace node between two
                ' PACKITPREVSIB elements ends the run.
                While Not lSibling Is Nothing AndAlso lSibling.LocalName = CPackPrevSibTagName _
                    AndAlso lSibling.NamespaceURI = CBINamespaceURI
                    lsw.Write(lSibling.InnerXml)
                    lSibling = lSibling.NextSibling
                End While
                loString = loString & lsw.GetStringBuilder.ToString
                loString = EscapingServices.EncStringUTF7(loString)
                ' A run with no preceding sibling throws, and a preceding sibling that is not an
                ' element fails the cast.
                If loNode.PreviousSibling Is Nothing Then
                    Throw New BExXMLServiceException("Unpack: Previous Node is nothing ", Nothing)
                Else
                    CType(loNode.PreviousSibling, XmlElement).SetAttribute(CPackPrevSibAttributeName, loString)
                End If
            Next
            While lNL.Count > 0
                lNL.Item(0).ParentNode.RemoveChild(lNL.Item(0))
                lNL = Me.GetElementsByTagName(CPackPrevSibTagName, CBINamespaceURI)
            End While

        End Sub

        ''' <summary>
        ''' For each CPackAttributeName attribute found by XPath, empties the attribute and decodes
        ''' its text. Unless the text is the cUNPACKATTR marker, the text is parsed into a new
        ''' CPackTagName element in CBINamespaceURI with prefix B, which becomes the owner's first
        ''' child.
        ''' </summary>
        Public Sub UnPackXML_PACKIT()

            'BEGIN packit
            Dim loNode As XmlNode
            Dim lNL As XmlNodeList
            lNL = Me.SelectNodes("//@" & CPackAttributeName)
            For Each loNode In lNL
                Dim lXAttr As XmlAttribute
                Dim lTemp As XmlElement
                Dim lsStr1, lsStr2 As String
                lXAttr = CType(loNode, XmlAttribute)
                lsStr1 = lXAttr.Value
                ' The attribute is blanked, not removed, so it stays on the element with an empty
                ' value.
                lXAttr.Value = ""
                If lsStr1 IsNot Nothing Then
                    lsStr2 = EscapingServices.DecStringUTF7(lsStr1)
                    'lsStr2 is empty if lsStr1 had error path through an escape sequence
                    'lsStr2 is unpackit if lsStr1 contained an unpack instruction. (local doc is content doc)
                    If lsStr2 IsNot Nothing AndAlso lsStr2 <> cUNPACKATTR Then


                        lTemp = CreateElement("B", CPackTagName, CBINamespaceURI)
                        Try
                            ' Setting InnerXml parses the text in the context of the new element.
                            ' On a parse error the text is traced and no element is inserted, but
                            ' the attribute stays blanked.
                            lTemp.InnerXml = lsStr2
                            lXAttr.OwnerElement.PrependChild(lTemp)
                        Catch ex As Exception
                            BExTrace.WriteLineNumber(lsStr2, TraceLevel.Info)
                            BExTrace.WriteException("Unpack Failed", ex)

                        End Try

                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Inverse of PackXML_PACKITPREVSIB: the attribute is blanked and its decoded text placed
        ''' in one new PACKITPREVSIB element inserted right after the owner. A run that was packed
        ''' from several elements therefore comes back as a single element.
        ''' </summary>
        Public Sub UnPackXML_PACKITPREVSIB()

            'BEGIN packit
            Dim loNode As XmlNode
            Dim lNL As XmlNodeList
            lNL = Me.SelectNodes("//@" & CPackPrevSibAttributeName)
            For Each loNode In lNL
                Dim lXAttr As XmlAttribute
                Dim lTemp As XmlElement
                Dim lsStr1, lsStr2 As String
                lXAttr = CType(loNode, XmlAttribute)
                lsStr1 = lXAttr.Value
                lXAttr.Value = ""
                If lsStr1 IsNot Nothing Then
                    lsStr2 = EscapingServices.DecStringUTF7(lsStr1)
                    If lsStr2 IsNot Nothing Then
                        lTemp = CreateElement("B", CPackPrevSibTagName, CBINamespaceURI)
                        Try
                            lTemp.InnerXml = lsStr2
                            ' Insert errors are caught along with parse errors, traced, and leave
                            ' the attribute blanked.
                            lXAttr.OwnerElement.ParentNode.InsertAfter(lTemp, lXAttr.OwnerElement)
                        Catch ex As Exception
                            BExTrace.WriteLineNumber(lsStr2, TraceLevel.Info)
                            BExTrace.WriteException("Unpack PrevSib Failed", ex)
                        End Try
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' <c>cHASATTRPACKAttributeName</c> ("sapbwhasattr")
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UnPackXML_PACKATTR()
            Dim loAttr As XmlAttribute
            Dim lNL As XmlNodeList
            'You have to save the attributes that you are going to remove in a collection,
            'then remove them from the underlying XMLElement in a separate loop
            Dim lAttrCollection As ArrayList
            Dim lAttr As XmlAttribute
            ' Each marked element is visited once through its marker attribute, and its prefixed
            ' attributes are unpacked.
            lNL = Me.SelectNodes("//@" & cHASATTRPACKAttributeName)
            For Each loAttr In lNL
                Dim loParent As XmlElement
                loParent = loAttr.OwnerElement()
                lAttrCollection = New ArrayList(10)
                ' The marker is removed before the attribute loop, so it is not read as a packed
                ' value.
                loParent.RemoveAttribute(cHASATTRPACKAttributeName)
                For Each lAttr In loParent.Attributes
                    Dim lsStr1, lsStr2 As String
                    Dim loTemp As XmlElement
                    lsStr1 = lAttr.Value
                    ' Only values that start with the prefix are decoded and queued for removal;
                    ' all other attributes stay as they are.
                    If lsStr1 IsNot Nothing AndAlso lsStr1.StartsWith(cPACKAttrPrefix) Then
                        lAttrCollection.Add(lAttr)
                        lsStr1 = lsStr1.Substring(cPACKAttrPrefixLength)
                        lsStr2 = EscapingServices.decodeUTF8Base64(lsStr1)
                        If lsStr2 IsNot Nothing Then
                            loTemp = CreateElement("B", cPACKITATTRTagName, CBINamespaceURI)
                            Try
                                loTemp.InnerXml = "<abc/>"
                                loTemp.InnerXml = lsStr2
                                ' Only the first top-level node of the decoded text is moved, as
                                ' the owner's first child; any further top-level nodes stay in the
                                ' discarded container element.
                                Dim loMoved As XmlNode = lAttr.OwnerElement.PrependChild(loTemp.FirstChild)
                                If loMoved IsNot Nothing AndAlso _
                                    loMoved.NodeType = XmlNodeType.Element AndAlso _
                                    loMoved.LocalName = "attribute" Then
                                    Dim ldAttr As XmlElement = DirectCast(loMoved, XmlElement)
                                    ' An unnamed attribute element takes the name of the attribute
                                    ' it came from: an attribute tip whose decoded text is
                                    ' <attribute>x</attribute> becomes <attribute
                                    ' name="tip">x</attribute> on the owner.
                                    If Not ldAttr.HasAttribute("name") OrElse ldAttr.GetAttribute("name") = String.Empty Then
                                        ldAttr.SetAttribute("name", lAttr.Name)
                                    End If
                                End If

                            Catch ex As Exception
                                BExTrace.WriteLineNumber(lsStr2, TraceLevel.Info)
                                BExTrace.WriteException("Unpack Attribute Failed", ex)
                            End Try
                        End If
                    End If
                Next
                For Each lAttr In lAttrCollection
                    ' A CPackAttributeName holding the cUNPACKATTR marker is removed together with
                    ' the packed attributes. The check runs once per queued attribute, and
                    ' removing an attribute that is already gone has no effect.
                    If lAttr.OwnerElement.GetAttribute(CPackAttributeName) = cUNPACKATTR Then
                        loParent.RemoveAttribute(CPackAttributeName)
                    End If
                    lAttr.OwnerElement.RemoveAttribute(lAttr.Name)
                Next
            Next
        End Sub

#Region "EncDecImplementation"

#Region "Q"

        ''' <summary>
        ''' Writes each UTF-16 code unit as four uppercase hex digits, so "Az" becomes "0041007A".
        ''' The output is always four times the input length, the capacity given to the
        ''' StringBuilder, and each half of a surrogate pair is encoded on its own.
        ''' </summary>
        Public Function EncStringQ(ByVal iStr As String) As String
            Dim lchar As Char, lsAdd As String
            Dim lsw As New StringWriter(New StringBuilder(iStr.Length * 4))
            For Each lchar In iStr
                lsAdd = String.Format("{0:X4}", AscW(lchar)).Replace(" ", "0")
                lsw.Write(lsAdd)
            Next
            lsw.Flush()
            Return lsw.GetStringBuilder.ToString()
        End Function

        ''' <summary>
        ''' Reads groups of four hex digits back into characters, so "0041007A" gives "Az". Trailing
        ''' characters that do not fill a group are ignored, an empty string gives an empty result,
        ''' and a non-hex digit makes Integer.Parse throw.
        ''' </summary>
        Public Function DecStringQ(ByVal iStr As String) As String
            Dim lsw As New StringWriter(New StringBuilder(iStr.Length \ 4))
            Dim i As Integer
            For i = 0 To iStr.Length - 4 Step 4
                Dim lInt As Integer = Integer.Parse(iStr.Substring(i, 4), Globalization.NumberStyles.HexNumber)
                lsw.Write(ChrW(lInt))
            Next
            lsw.Flush()
            Return lsw.GetStringBuilder.ToString()
        End Function

#End Region

#End Region

#End Region

    End Class

End Namespace
