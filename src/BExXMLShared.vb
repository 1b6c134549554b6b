' Helpers for editing and querying System.Xml DOM trees: moving, renaming, replacing and
' unwrapping nodes, reading typed values with fallbacks, stripping comments, indented
' serialization, and rebuilding positional XPath strings for a node. The nested BExXPath type
' splits a slash-separated path into BExXPNode steps. MakeNodeSafe uses those steps to find the
' longest part of a path that already exists and then appends the missing elements or attribute,
' and the SetXPATHCreating* methods build on it to write values. EvalXPATH substitutes Hashtable
' parameters into a path and folds integer arithmetic inside square brackets through EvalOpMul,
' EvalOpAddSafe and EvalBra. The only shared state is the compiled regex sRegEx used by
' SetAttributes, and ABAPXML reads child element text by name.
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.IO


Namespace BExXMLServices
    'Brückenklasse, die die Funktionalität der XMLKit aufnimmt, ohne daß eine weitere Datei nötig ist
    Public Class BExXMLShared
        Private Shared sRegEx As Regex = New Regex("@([a-zA-Z0-9]+)='([^']*)'\s*")
        ''' <summary>
        ''' Builds a same-document element with the new name, copies the attributes by qualified
        ''' name, moves every child into it and puts it where the old element stood; iElement is
        ''' left detached and empty, and it must have a parent.
        ''' </summary>
        Public Shared Function renameElement(ByVal iElement As XmlElement, _
                                             ByVal iNewPrefix As String, _
                                             ByVal iNewLocalName As String, _
                                             ByVal iNamespaceURI As String) As XmlElement
            Dim th_NewElement As XmlElement = iElement.OwnerDocument.CreateElement(iNewPrefix, iNewLocalName, iNamespaceURI)
            'copy attributes
            AlignElementAttributes(th_NewElement, iElement)

            '' copy over children of original element
            Dim th_Temp As XmlNode = iElement
            ' AppendChild moves a node that already belongs to this document, so FirstChild
            ' changes on every pass and the loop ends once the old element is empty; child order
            ' is kept.
            While Not th_Temp.FirstChild Is Nothing
                th_NewElement.AppendChild(th_Temp.FirstChild)
            End While

            'insert new element in same position as the original element to be renamed
            Dim th_Head As XmlNode = iElement.PreviousSibling

            ' The previous sibling was captured before removal; InsertAfter with a Nothing
            ' reference inserts at the start of the child list, so an element that was the first
            ' child stays first.
            Dim th_Parent As XmlNode = iElement.ParentNode
            th_Parent.RemoveChild(iElement)
            th_Parent.InsertAfter(th_NewElement, th_Head)
            Return th_NewElement
        End Function
        ''' <summary>
        ''' Only child nodes are removed; the node's own attributes are untouched.
        ''' </summary>
        Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
            While iNode.HasChildNodes
                iNode.RemoveChild(iNode.FirstChild)
            End While
        End Sub
        '//////////////////
        'adds the new child before the first child it can find, if it canot find one, it inserts it at the end
        Public Shared Function importAsFirstChild(ByVal iNode As XmlElement, ByRef iNewChild As XmlNode) As XmlNode
            ' ImportNode deep-copies iNewChild into iNode's document, so the caller's node stays
            ' where it was. With an empty iNode, FirstChild is Nothing and InsertBefore then
            ' appends, making the copy the only child.
            Return iNode.InsertBefore(iNode.OwnerDocument.ImportNode(iNewChild, True), iNode.FirstChild)
        End Function
        ''' <summary>
        ''' Same remove-then-insert-after-previous-sibling pattern as renameElement; because the
        ''' replacement is a text node, any markup in iTextString becomes literal text, not child
        ''' elements. iNode must have a parent.
        ''' </summary>
        Public Shared Function replaceWithTextNode(ByVal iNode As XmlNode, ByVal iTextString As String) As XmlNode
            Dim th_ReturnNode As XmlNode
            th_ReturnNode = iNode.OwnerDocument.CreateTextNode(iTextString)
            Dim th_Head As XmlNode = iNode.PreviousSibling
            Dim th_Parent As XmlNode = iNode.ParentNode
            th_Parent.RemoveChild(iNode)
            th_Parent.InsertAfter(th_ReturnNode, th_Head)
            Return th_ReturnNode
        End Function
        '///////////////////////// Direct Deserialization (only advantage, that behaviour is as for all other BExXMLDoc values)
        Public Shared Function ParseBoolVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As Boolean) As Boolean
            ' The XPath should select an attribute or text node: an element's Value is Nothing,
            ' which makes Boolean.Parse throw. A missing node or a bad XPath also ends in the
            ' Catch. Boolean.Parse accepts only True/False in any case, so enabled="true" gives
            ' True while enabled="1" gives iDefault.
            Try
                Return Boolean.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        ''' <summary>
        ''' Integer.Parse uses the current culture and allows surrounding whitespace and a leading
        ''' sign; "12" gives 12, while "1.5", "", values above 2147483647, a missing node or a bad
        ''' XPath all give iDefault.
        ''' </summary>
        Public Shared Function ParseIntVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As Integer) As Integer
            Try
                Return Integer.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        Public Shared Function ParseStringVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As String) As String
            ' Unlike the Bool and Int variants, a missing node is checked explicitly; the Catch
            ' then only covers XPath or namespace-prefix errors. A selected element returns its
            ' Value, which is Nothing, rather than iDefault.
            Try
                Dim th_Node As XmlNode = iNode.SelectSingleNode(iXPath, iNSMgr)
                If th_Node Is Nothing Then
                    Return iDefault
                Else
                    Return th_Node.Value
                End If

            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        Public Shared Function ParseAttrBoolVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As Boolean) As Boolean
            ' The cast throws when iNode is not an element, which also yields iDefault; an
            ' attribute that is present but empty makes Boolean.Parse throw, so it too gives
            ' iDefault.
            Try
                If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
                    Return Boolean.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
                Else
                    Return iDefault
                End If
            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        ''' <summary>
        ''' A missing attribute, a non-element node, or a value Integer.Parse rejects (e.g. "abc" or
        ''' "") all return iDefault.
        ''' </summary>
        Public Shared Function ParseAttrIntVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As Integer) As Integer
            Try
                If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
                    Return Integer.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
                Else
                    Return iDefault
                End If

            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        ''' <summary>
        ''' An attribute that exists with an empty value returns "" rather than iDefault; only a
        ''' missing attribute or a non-element iNode falls back.
        ''' </summary>
        Public Shared Function ParseAttrStringVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As String) As String
            Try
                If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
                    Return CType(iNode, XmlElement).GetAttribute(iAttrName)
                Else
                    Return iDefault
                End If
            Catch ex As Exception
                Return iDefault
            End Try
        End Function
        ''entfernt die Kommentare aus dem ganzen Baum
        Public Shared Sub StripComments(ByVal iNode As XmlNode)
            ' Starts from the owner document, so comments anywhere in that document tree are
            ' removed, not just near iNode; nodes not attached to the document are not reached.
            ' iNode must not be the XmlDocument itself, whose OwnerDocument is Nothing.
            StripCommentsOnChildren(iNode.OwnerDocument)
        End Sub
        '''wie oben, geht aber nur tiefer als iNode
        Public Shared Sub StripCommentsBelow(ByVal iNode As XmlNode)
            ' Only descendants are scanned; if iNode is itself a comment it stays in place.
            StripCommentsOnChildren(iNode)
        End Sub
        ''' <summary>
        ''' Comments are only collected during the For Each and removed afterwards, because removing
        ''' children of the ChildNodes list being enumerated would disturb the enumeration.
        ''' Non-comment children are recursed into first; the stack is created only once a comment
        ''' is found, and pop order does not matter.
        ''' </summary>
        Private Shared Sub StripCommentsOnChildren(ByVal iNode As XmlNode)
            If iNode.ChildNodes Is Nothing Then Return
            Dim th_Stack As Stack
            For Each th_Node As XmlNode In iNode.ChildNodes
                If TypeOf th_Node Is XmlComment Then
                    If th_Stack Is Nothing Then th_Stack = New Stack
                    th_Stack.Push(th_Node)
                Else
                    StripCommentsOnChildren(th_Node)
                End If
            Next
            If Not th_Stack Is Nothing Then
                While th_Stack.Count > 0
                    Dim th_CommentNode As XmlNode = th_Stack.Pop
                    ' The parent here is always iNode, since only iNode's direct children were
                    ' pushed.
                    th_CommentNode.ParentNode.RemoveChild(th_CommentNode)
                End While
            End If
        End Sub

        ''' <summary>
        ''' gibt einen String des XML-Tree zurueck mit Einrueckungen
        ''' </summary>
        ''' <param name="iNode">Das XML zu dem die Einrueckungen erzeugt werden</param>
        ''' <returns>XML-Text mit Einrueckungen</returns>
        Public Shared Function IndentString(ByVal iNode As XmlNode) As String
            ' The XmlTextWriter writes into an in-memory StringWriter with two-space indentation,
            ' so <a><b/></a> comes back as "<a>", a new line, "  <b />", a new line and "</a>".
            ' Flush must run before ToString, or buffered output would be missing. If iNode is a
            ' document, its XML declaration is written as well.
            Dim th_StringWriter As New StringWriter
            Dim th_xtw As XmlTextWriter = New XmlTextWriter(th_StringWriter)
            th_xtw.Formatting = Formatting.Indented
            th_xtw.Indentation = 2
            'Call WriteTo on a node (element or document) in order to get indentation
            iNode.WriteTo(th_xtw)
            th_xtw.Flush()
            Return th_StringWriter.ToString()
        End Function

        ''' <summary>
        ''' Erzwingt den Prefix innerhalb des Namespaces an!
        ''' </summary>
        ''' <param name="iNode">Suchbaum</param>
        ''' <param name="iPrefix">Neuer Prefix</param>
        ''' <param name="iNSURI">Namespace</param>
        Public Shared Sub ForcePrefix(ByVal iNode As XmlNode, ByVal iPrefix As String, ByVal iNSURI As String)
            ' A document passes straight through to its children, an element in namespace iNSURI
            ' gets its prefix replaced while keeping its namespace, and any other node type ends
            ' that branch. Attributes are never visited, because ChildNodes does not include them,
            ' so existing xmlns declarations stay as they are.
            Select Case iNode.NodeType
                Case XmlNodeType.Document
                Case XmlNodeType.Element
                    If iNode.NamespaceURI = iNSURI Then iNode.Prefix = iPrefix
                Case Else
                    Exit Sub
            End Select
            For Each th_Child As XmlNode In iNode.ChildNodes
                ForcePrefix(th_Child, iPrefix, iNSURI)
            Next
        End Sub

        ''' <summary>
        ''' wertet eine XPATH aus, die Parameter mit @()-Syntax enthaelt,
        ''' deren Ergebnis vor<xpath_param> und nach Ersetzung in <,> steht
        ''' Die Parameter werden durch die Parametrisierung ersetzt
        ''' </summary>
        ''' <param name="iXPath">XPATH-Ausdruck</param>
        ''' <param name="iArgs">Hashtable: Args.put(@(x), RS) gibt xPath für XPath-y Parametrisierung</param>
        ''' <returns>XPath-Ergebnis</returns>
        Public Shared Function EvalXPATH(ByVal iXPath As String, ByVal iArgs As Hashtable) As String
            ' Each key is replaced literally by its value everywhere in the path, in Hashtable
            ' order, which is unspecified, so no key should occur inside another key or inside a
            ' value. Example: "item[@(i)+1]" with "@(i)" mapped to "3" becomes "item[3+1]", then
            ' the bracket fold gives "item[4]". The result is the rewritten path string, not the
            ' result of evaluating it against a document.
            If Not iArgs Is Nothing Then
                For Each th_Key As String In iArgs.Keys
                    Dim th_value As String = iArgs(th_Key)
                    iXPath = iXPath.Replace(th_Key, th_value)
                Next
            End If
            ' The one-argument overload takes its argument ByRef, so iXPath is rewritten in place;
            ' its Boolean result is not used.
            EvalXPATH(iXPath)
            Return iXPath
        End Function
        ''' <summary>
        ''' Each bracket whose content is only digits, parentheses, spaces and + - * / is reduced to
        ''' a single integer. Example "a[2*(3+1)]": EvalOpAddSafe turns 3+1 into 4, EvalBra turns
        ''' (4) into 4, the next pass of EvalOpMul turns 2*4 into 8, and a pass with no changes ends
        ''' the loop, giving "a[8]". Brackets holding any other characters, such as @ or letters,
        ''' are left alone.
        ''' </summary>
        Private Shared Function EvalXPATH(ByRef iSTr As String) As Boolean
            Dim S As String = "\[([0-9\(\) +/*-]+)\]"
            Dim R As Regex = New Regex(S)
            Dim M As Match = R.Match(iSTr)
            While M.Success

                Dim S1 As String = M.Groups.Item(1).Value
                S1 = S1.Replace(" ", "")
                ' The operator test skips the first character, so a bracket that is just a signed
                ' number such as "[-3]" is taken over unchanged.
                Dim S2 As String = S1.Substring(1)
                If S2.IndexOfAny(New Char() {"+"c, "-"c, "*"c, "/"c}) <> -1 Then
                    Dim Cont As Boolean = True
                    While Cont
                        Cont = False
                        ' VB's Or does not short-circuit, so all three passes run on every round;
                        ' the loop stops only after a round in which none of them changed S1.
                        Cont = Cont Or EvalOpMul(S1)
                        Cont = Cont Or EvalOpAddSafe(S1)
                        Cont = Cont Or EvalBra(S1)
                    End While
                End If
                ' Prefix keeps the "[" and Suffix starts at the "]", so only the bracket content
                ' is swapped out.
                Dim Prefix As String = iSTr.Substring(0, M.Groups(0).Index + 1)
                Dim Suffix As String = iSTr.Substring(M.Groups(0).Index + M.Groups(0).Length - 1)
                iSTr = Prefix + S1 + Suffix
                ' Searching again from just after the "[" skips the bracket just rewritten and
                ' moves on to later brackets in the changed string.
                M = R.Match(iSTr, M.Groups(0).Index + 1)
            End While
        End Function
        ''' <summary>
        ''' Folds the leftmost a*b or a/b of unsigned integers and restarts from the beginning, so
        ''' operators chain from left to right: "8/2*3" becomes "4*3", then "12". / is integer
        ''' division, so 7/2 gives 3, and a divisor of 0 throws DivideByZeroException. Returns True
        ''' if anything was folded.
        ''' </summary>
        Private Shared Function EvalOpMul(ByRef iStr As String) As Boolean
            EvalOpMul = False
            Dim Lit As String = "(-)?(\d+)([*/])(\d+)"
            Dim R As Regex = New Regex(Lit)
            Dim M As Match = R.Match(iStr)
            While M.Success
                Dim Op1, Op2, OpRes As Integer
                Dim Prefix, Suffix As String
                Dim Op As String
                ' A "-" before the left operand stays in the prefix, so the product is unsigned.
                Op1 = Integer.Parse(M.Groups(2).Value)
                Op = M.Groups(3).Value
                Op2 = Integer.Parse(M.Groups(4).Value)
                Select Case Op
                    Case "/"
                        OpRes = Op1 \ Op2
                    Case "*"
                        OpRes = Op1 * Op2
                    Case Else

                End Select
                ' Cutting the prefix at group 2 rather than group 0 leaves any matched minus in
                ' place, e.g. "-6/3" becomes "-" & "2" = "-2".
                Prefix = iStr.Substring(0, M.Groups(2).Index)
                Suffix = iStr.Substring(M.Groups(0).Index + M.Groups(0).Length)
                iStr = Prefix + OpRes.ToString + Suffix
                M = R.Match(iStr)
                EvalOpMul = True
            End While

        End Function
        ''' <summary>
        ''' First pass: folds unsigned a+b and a-b only when neither operand is bound to a * or /
        ''' next to it and the left number is not preceded by "-". Example "2*3+1": 3+1 is skipped
        ''' because the prefix ends in "*", EvalOpMul later makes "6+1", and a following round gives
        ''' "7". Returns True if anything was folded.
        ''' </summary>
        Private Shared Function EvalOpAddSafe(ByRef iStr As String) As Boolean
            EvalOpAddSafe = False
            'first: only select match that is no sign
            Dim Op1, Op2, OpRes As Integer
            Dim Prefix, Suffix As String
            Dim Op As String
            Dim S As String = "(\d+)([+-])(\d+)"
            Dim R As Regex = New Regex(S)
            Dim M As Match = R.Match(iStr)
            While M.Success
                Op1 = Integer.Parse(M.Groups(1).Value)
                Op = M.Groups(2).Value
                Op2 = Integer.Parse(M.Groups(3).Value)
                Prefix = iStr.Substring(0, M.Groups(0).Index)
                Suffix = iStr.Substring(M.Groups(0).Index + M.Length)
                ' A leading "-" would make the left operand negative; those cases are left to the
                ' second pass below.
                If Not Prefix.EndsWith("-") AndAlso Not Prefix.EndsWith("*") AndAlso Not Prefix.EndsWith("/") _
                    AndAlso Not Suffix.StartsWith("*") AndAlso Not Suffix.StartsWith("/") Then
                    Select Case Op
                        Case "-"
                            ' Subtraction can produce a negative result, e.g. "1-5" becomes "-4",
                            ' which the second pass or a later round then handles as a signed
                            ' operand.
                            OpRes = Op1 - Op2
                        Case "+"
                            OpRes = Op1 + Op2
                        Case Else
                    End Select
                    iStr = Prefix + OpRes.ToString + Suffix
                    EvalOpAddSafe = True
                    ' Matching resumes at the same position, where the result now starts, so
                    ' chains fold from the left within one call: "1+2+3" becomes "3+3", then "6".
                    M = R.Match(iStr, M.Index)
                Else
                    M = R.Match(iStr, M.Index + 1)
                End If
            End While

            'second: select matches with 1 Sign at the beginning
            S = "-(\d+)([+-])(\d+)"
            ' Second pass: a negative left operand, e.g. "-4+1" gives -3. Matching resumes one
            ' character in, past the result's leading minus, so "-1-2-3" only reaches "-3-3" here;
            ' the phase-one check skips "3-3", and the next round of the caller's loop finishes it
            ' as "-6".
            R = New Regex(S)
            M = R.Match(iStr)
            While M.Success
                Dim OpN1, OpN2 As Integer
                OpN1 = -Integer.Parse(M.Groups(1).Value)
                Op = M.Groups(2).Value
                OpN2 = Integer.Parse(M.Groups(3).Value)
                Prefix = iStr.Substring(0, M.Groups(0).Index)
                Suffix = iStr.Substring(M.Groups(0).Index + M.Length)
                If Not Prefix.EndsWith("*") AndAlso Not Prefix.EndsWith("/") _
                    AndAlso Not Suffix.StartsWith("*") AndAlso Not Suffix.StartsWith("/") Then
                    Select Case Op
                        Case "-"
                            OpRes = OpN1 - OpN2
                        Case "+"
                            OpRes = OpN1 + OpN2
                        Case Else
                    End Select
                    iStr = Prefix + OpRes.ToString + Suffix
                    EvalOpAddSafe = True
                    M = R.Match(iStr, M.Index + 1)
                Else
                    M = R.Match(iStr, M.Index + 1)
                End If
            End While
        End Function
        ''' <summary>
        ''' Drops parentheses around a single unsigned number, "(4)" becoming "4", and restarts from
        ''' the beginning after each removal so nested pairs such as "((4))" are unwrapped fully. A
        ''' parenthesised negative number such as "(-4)" does not match.
        ''' </summary>
        Private Shared Function EvalBra(ByRef iStr As String) As Boolean
            EvalBra = False
            Dim Lit As String = "\((\d+)\)"
            Dim R As Regex = New Regex(Lit)
            Dim M As Match = R.Match(iStr)
            While M.Success
                Dim Prefix, Suffix As String
                Prefix = iStr.Substring(0, M.Groups(0).Index)
                ' Suffix starts one character after group 1, which skips the closing ")".
                Suffix = iStr.Substring(M.Groups(1).Index + M.Groups(1).Length + 1)
                iStr = Prefix + M.Groups(1).Value + Suffix
                EvalBra = True
                M = R.Match(iStr)
            End While
        End Function

        ''' <summary>
        ''' Erzeugt ausgehend von einem Baum und einem XPATH die angegebene XPATH-Struktur, indem fehlende Knoten ergaenzt
        ''' werden und endlich den Wert durch den angebenen ersetzt.
        ''' </summary>
        ''' <param name="iParentNode">Dokument-Wurzel</param>
        ''' <param name="iNSMgr">Beschreibende Prefixe im Namespace-Manager</param>
        ''' <param name="iXPath">XPATH-String</param>
        ''' <param name="iValue">Zu setzender Wert</param>
        Public Shared Sub SetXPATHCreating(ByVal iParentNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String)
            ' An XPath that throws is logged and treated as not found, so the code then tries to
            ' create that path with MakeNodeSafe. For an element target, iValue is first tried as
            ' XML: a well-formed value replaces all children with a copy of its root element, and
            ' anything else ("5", "a<b") goes in through InnerText as plain text. Attribute and
            ' text targets take iValue as their Value.
            Dim th_ResNode As XmlNode
            Try
                th_ResNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
            Catch ex As Exception
                BExTrace.WriteException("Bad xpath expression: " & iXPath, ex)
                th_ResNode = Nothing
            End Try
            If Not th_ResNode Is Nothing Then
                ' GetType Is GetType(XmlElement) compares the exact runtime type, so an instance
                ' of a class derived from XmlElement takes the Value branch instead.
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    Dim th_MyXMLDoc As BExXMLDoc = New BExXMLDoc
                    Try
                        th_MyXMLDoc.LoadXml(iValue)
                        ' Only the root element of the parsed document is taken, without a
                        ' declaration or comments before it; ImportNode copies it into the target
                        ' document.
                        Dim th_NewImportedNode As XmlNode = th_ResNode.OwnerDocument.ImportNode(th_MyXMLDoc.DocumentElement, True)
                        ' Children are removed from the last index down so the remaining indices
                        ' stay valid; the target's attributes are kept.
                        For i As Integer = th_ResNode.ChildNodes.Count - 1 To 0 Step -1
                            Dim th_FirstChild As XmlNode = th_ResNode.ChildNodes.Item(i)
                            th_FirstChild.ParentNode.RemoveChild(th_FirstChild)
                        Next
                        th_ResNode.AppendChild(th_NewImportedNode)
                    Catch ex As Exception
                        'es scheint nicht XML zu sein - nehmen wir also einen anderen Weg
                        th_ResNode.InnerText = iValue
                    End Try
                Else
                    th_ResNode.Value = iValue
                End If
            Else

                ' MakeNodeSafe returns the node at the end of the path, creating every missing
                ' step on the way.
                th_ResNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    Dim th_MyXMLDoc As BExXMLDoc = New BExXMLDoc
                    Try
                        th_MyXMLDoc.LoadXml(iValue)
                        Dim th_NewImportedNode As XmlNode = th_ResNode.OwnerDocument.ImportNode(th_MyXMLDoc.DocumentElement, True)
                        For i As Integer = th_ResNode.ChildNodes.Count - 1 To 0 Step -1
                            Dim th_FirstChild As XmlNode = th_ResNode.ChildNodes.Item(i)
                            th_FirstChild.ParentNode.RemoveChild(th_FirstChild)
                        Next
                        th_ResNode.AppendChild(th_NewImportedNode)
                    Catch ex As Exception
                        'es scheint nicht XML zu sein - nehmen wir also einen anderen Weg
                        th_ResNode.InnerText = iValue
                    End Try
                Else
                    th_ResNode.Value = iValue
                End If

            End If
        End Sub
        ''' <summary>
        ''' setzt nur Daten, wenn distinct
        ''' </summary>
        ''' <param name="iParentNode">Baum</param>
        ''' <param name="iNSMgr">Namespace-Manager</param>
        ''' <param name="iXPath">Setz-Knoten</param>
        ''' <param name="iValue">Wert, der gesetzt werden soll</param>
        ''' <returns>true, falls natsetzung noetig, false wenn redundant</returns>
        Public Shared Function SetXPATHCreatingIfDistinct(ByVal iParentNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String) As Boolean
            ' Values go in only as text, never parsed as XML. False is returned only when an
            ' existing non-element node already holds exactly iValue; an element always gets its
            ' InnerText rewritten and returns True even if the text was equal, and a newly created
            ' node always returns True.
            Dim th_ResNode As XmlNode
            Try
                th_ResNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
            Catch ex As Exception
                BExTrace.WriteException("Bad xpath expression: " & iXPath, ex)
                th_ResNode = Nothing
            End Try
            If Not th_ResNode Is Nothing Then
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    th_ResNode.InnerText = iValue
                ElseIf th_ResNode.Value = iValue Then
                    Return False
                Else
                    th_ResNode.Value = iValue
                End If
            Else
                th_ResNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    th_ResNode.InnerText = iValue
                Else
                    th_ResNode.Value = iValue
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Selektiert und erzeugt die Knotenstruktur, die mit iXPath beschrieben wird (ggf. durch Element-Nodes)
        ''' als XML-Element
        ''' </summary>
        ''' <param name="iParentNode">XPath-Baumwurzel</param>
        ''' <param name="iNSMgr">Namespace-Manager des XML-Dokumentes</param>
        ''' <param name="iXPath">Selektions-Ausdruck</param>
        ''' <returns>Nihct null, wenn der Knoten als XML-Element existiert (und erzeugt werden kann)</returns>
        Public Shared Function SetXPATHCreatingElement(ByVal iParentNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlElement
            ' Returns the element at iXPath, creating missing steps, or Nothing with a trace line
            ' when the path ends at a non-element. When the last step is an attribute that had to
            ' be created, MakeNodeSafe has already added it to the tree before Nothing is
            ' returned.
            Dim th_ResNode As XmlNode
            Try
                th_ResNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
            Catch ex As Exception
                BExTrace.WriteException("Bad xpath expression: " & iXPath, ex)
                th_ResNode = Nothing
            End Try
            If Not th_ResNode Is Nothing Then
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    Return CType(th_ResNode, XmlElement)
                Else
                    BExTrace.WriteLine("$ Selected node is not an Element ", iXPath, iParentNode.OuterXml)
                    Return Nothing
                End If
            Else
                th_ResNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    Return CType(th_ResNode, XmlElement)
                Else
                    BExTrace.WriteLine("$ Selected node is not an Element ", iXPath, iParentNode.OuterXml)
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Holt einen Wert aus einer 
        ''' </summary>
        Public Shared Function GetXPATHValueOrDBNULL(ByVal iParentNode As XmlElement, ByVal iNSMGR As XmlNamespaceManager, ByVal iXPATH As String) As Object
            'This can ONLY happen if the given xpath is not correct OR xpath NAMESPACES and XMLNAMESPACE are different
            Dim th_ResNode As XmlNode
            ' Only XSLT and XPath exceptions are caught, logged as fatal and reported through
            ' Trace.Fail; whether Trace.Fail halts depends on the configured trace listeners. If
            ' execution continues, th_ResNode is still Nothing and DBNull.Value is returned; other
            ' exception types propagate.
            Try
                th_ResNode = iParentNode.SelectSingleNode(iXPATH, iNSMGR)
            Catch ex As XsltException
                BExTrace.WriteExceptionFATAL("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH, ex)
                Trace.Fail("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH)
            Catch ex As XPathException
                BExTrace.WriteExceptionFATAL("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH, ex)
                Trace.Fail("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH)
            End Try

            ' Elements yield InnerText, all descendant text joined, so <a>x<b>y</b></a> gives
            ' "xy"; other nodes yield Value. A missing node gives DBNull.Value, which keeps it
            ' apart from an empty string, e.g. when filling a DataRow.
            If Not th_ResNode Is Nothing Then
                If th_ResNode.GetType Is GetType(XmlElement) Then
                    Return th_ResNode.InnerText
                Else
                    Return th_ResNode.Value
                End If
            Else
                Return DBNull.Value
            End If
        End Function


        ''' <summary>
        ''' Erzeugt ausgehend von einem Baum und einem XPATH die angegebene XPATH-Struktur, indem fehlende Knoten ergaenzt
        ''' werden.
        ''' </summary>
        ''' <param name="aRoot">Dokument-Wurzel </param>
        ''' <param name="iNSMgr">Beschreibende Prefixe im Namespace-Manager</param>
        ''' <param name="iXPath">XPATH-String</param>
        ''' <returns>XmlNode On Path</returns>
        Public Shared Function MakeNodeSafe(ByVal aRoot As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlNode
            Dim th_XPath As BExXPath

            ' Parsing the path into steps can throw, e.g. Integer.Parse fails for a step like
            ' "row[last()]"; the error is logged as fatal and thrown again to the caller.
            Try
                th_XPath = New BExXPath(iXPath)
            Catch ex As Exception
                BExTrace.WriteExceptionFATAL("$ Bad XPATH : " + iXPath, ex)
                Throw ex
            End Try
            Dim th_Doc As XmlDocument
            ' aRoot may be the XmlDocument itself, whose OwnerDocument is Nothing, so the document
            ' is then taken from aRoot directly.
            If aRoot.OwnerDocument Is Nothing Then
                th_Doc = CType(aRoot, XmlDocument)
            Else
                th_Doc = aRoot.OwnerDocument
            End If
            Dim th_LastOKNode As XmlNode
            Dim th_CurrOKNode As XmlNode

            ' Example for "a/b/c" when only a/b exists: probes "a", then "a/b", then "a/b/c",
            ' which fails and leaves i = 3 with th_LastOKNode on b; i is then set back to 2 and
            ' only c is created under b. When the whole path exists, the loop ends with i = Length
            ' and a non-Nothing node, which is returned as is. An empty path returns aRoot.
            th_LastOKNode = aRoot
            th_CurrOKNode = aRoot

            Dim i As Integer = 0
            'wind up to the biggest XPath-Substring that already exists:
            While Not th_CurrOKNode Is Nothing AndAlso i < th_XPath.Length
                th_LastOKNode = th_CurrOKNode
                ' Substring(0, i) joins steps 0 through i inclusive, relative to aRoot;
                ' SelectSingleNode takes the first match in document order.
                th_CurrOKNode = aRoot.SelectSingleNode(th_XPath.Substring(0, i), iNSMgr)
                If Not th_CurrOKNode Is Nothing Then
                    th_LastOKNode = th_CurrOKNode
                End If
                i = i + 1
            End While
            'Return the node if it exists completely:
            If i = th_XPath.Length And Not th_CurrOKNode Is Nothing Then
                Return th_CurrOKNode
            End If
            'Complete the missing nodes'!!!!!!!!!!!!!!!!!
            Dim th_CollectionElement As XmlElement = Nothing
            If i <= th_XPath.Length Then
                ' The loop above left i one step past the first missing step, so stepping back
                ' makes creation start exactly at that step.
                i = i - 1 ' so wie bei Schleife oben endet und alle Elemente wieder mitnehmen.
                While i < th_XPath.Length
                    Dim th_NodeAtIndex As BExXPath.BExXPNode = th_XPath(i)
                    If th_NodeAtIndex.IsCollection Then
                        ' Example "row[3]" under a node with one existing row: ElementQuery is
                        ' "row" (predicate kept, position dropped), the count is 1, so two rows
                        ' are appended and the last one becomes the node the path continues from.
                        ' XPath positions start at 1, so [3] means three matching siblings.
                        Dim th_ExtNodeList As XmlNodeList = th_LastOKNode.SelectNodes(th_NodeAtIndex.ElementQuery, iNSMgr)
                        Dim th_StartIndex As Integer = th_ExtNodeList.Count
                        For j As Integer = th_StartIndex To th_NodeAtIndex.CollectionCount - 1
                            'Create new node:
                            th_CollectionElement = _
                                th_Doc.CreateElement(th_NodeAtIndex.PrefixDP & th_NodeAtIndex.LocalName, iNSMgr.LookupNamespace(iNSMgr.NameTable.Get(th_NodeAtIndex.Prefix)))
                            ' Attribute predicate terms of the step, e.g. [@name='x'], are written
                            ' onto each new element so that the created node matches the step.
                            SetAttributes(th_CollectionElement, th_NodeAtIndex.AttribString)
                            th_LastOKNode.AppendChild(th_CollectionElement)
                        Next
                        'Update placeholders
                        th_LastOKNode = th_CollectionElement
                    ElseIf th_NodeAtIndex.IsAttribute Then
                        ' The attribute gets the step name without "@" and no namespace lookup.
                        ' The previous node must be an element, and since an attribute cannot take
                        ' children, an attribute step has to be the last step of the path.
                        Dim th_NewAttribute As XmlAttribute = th_Doc.CreateAttribute(th_NodeAtIndex.Element)
                        DirectCast(th_LastOKNode, XmlElement).SetAttributeNode(th_NewAttribute)
                        th_LastOKNode = th_NewAttribute
                    Else
                        'just a node as before...
                        iNSMgr.NameTable.Add("bi")
                        ' The prefix is looked up in the namespace manager; an unprefixed step
                        ' asks for the prefix "" and gets the manager's default namespace, which
                        ' is empty unless one was added.
                        Dim th_CreatedElement As XmlElement =
                            th_Doc.CreateElement(th_NodeAtIndex.PrefixDP & th_NodeAtIndex.LocalName, iNSMgr.LookupNamespace(iNSMgr.NameTable.Get(th_NodeAtIndex.Prefix)))
                        SetAttributes(th_CreatedElement, th_NodeAtIndex.AttribString)
                        th_LastOKNode.AppendChild(th_CreatedElement)
                        th_LastOKNode = th_CreatedElement

                    End If
                    i = i + 1
                End While
            End If
            Return th_LastOKNode
        End Function
        Private Shared Sub SetAttributes(ByVal iEl As XmlElement, ByVal iAttributes As String)
            ' In VB a Nothing string compares equal to String.Empty, so a step without a
            ' predicate, whose AttribString is Nothing, also returns here.
            If iAttributes = String.Empty Then
                Return
            Else
                Dim th_Nex As Match = sRegEx.Match(iAttributes)
                While th_Nex.Success
                    iEl.SetAttribute(th_Nex.Groups.Item(1).Value, th_Nex.Groups.Item(2).Value)
                    th_Nex = sRegEx.Match(iAttributes, th_Nex.Index + 1)
                End While
            End If
        End Sub

        ''' <summary>
        ''' removes all nodes behind xpath (even those behind @ attributes!
        ''' </summary>
        ''' <param name="iNode">XMLNode</param>
        ''' <param name="iNSMgr">Namespace Manager</param>
        ''' <param name="iXPath">XPath</param>
        Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String)
            ' Selects and removes the first match again and again until none is left, because each
            ' removal changes the tree; removing an element also removes any matches inside it.
            ' Example "//@tmp" strips every tmp attribute. Attributes are removed through their
            ' owner element.
            Dim th_ResNode As XmlNode
            Do
                th_ResNode = iNode.SelectSingleNode(iXPath, iNSMgr)
                If TypeOf th_ResNode Is XmlAttribute Then
                    ' An attribute has no parent node; its owner element holds it.
                    CType(th_ResNode, XmlAttribute).OwnerElement.Attributes.Remove(CType(th_ResNode, XmlAttribute))
                ElseIf Not th_ResNode Is Nothing Then
                    th_ResNode.ParentNode.RemoveChild(th_ResNode)
                End If
            Loop Until th_ResNode Is Nothing
        End Sub

        ''' <summary>
        ''' Stripps ein Node entsprechend dem alten Verfahren: links wird nach rechts umkopiert
        ''' </summary>
        ''' <param name="iNode">Zu verarbeitender Knoten</param>
        Public Shared Sub StripNode(ByVal iNode As XmlNode)
            ' Unwraps iNode: each child is moved to just before iNode, which keeps the children in
            ' order, and then iNode is removed. Example <p><w>a<b/></w></p> becomes <p>a<b/></p>.
            ' iNode's attributes are dropped with it, and iNode must have a parent.
            While Not iNode.FirstChild Is Nothing
                Dim th_Child As XmlNode = iNode.FirstChild
                iNode.ParentNode.InsertBefore(th_Child, iNode)
            End While
            Dim th_Parent As XmlNode
            th_Parent = iNode.ParentNode
            th_Parent.RemoveChild(iNode)
        End Sub
        Public Shared Sub AlignElementAttributes(ByVal iELTarget As XmlElement, ByVal iELSource As XmlElement)
            ' Target attributes are cleared first so that the result matches the source exactly;
            ' only name and value strings are copied, so source and target may belong to different
            ' documents.
            iELTarget.RemoveAllAttributes()
            For Each th_Attr As XmlAttribute In iELSource.Attributes
                iELTarget.SetAttribute(th_Attr.Name, th_Attr.Value)
            Next
        End Sub
        ''' <summary>
        ''' Kopiert den Inhalt der Baeume und sorgt dafuer dass bis auf die Wurzel alles unmodifiziert bleibt wie gehabt
        ''' </summary>
        ''' <param name="iELTarget">Platzhalter</param>
        ''' <param name="iELSource">Original</param>
        Public Shared Sub AlignChildren(ByVal iELTarget As XmlElement, ByVal iELSource As XmlElement)
            ' Replaces the target's children with deep imported copies of the source's element
            ' children only; text, comments and processing instructions directly under the source
            ' are left out, though those inside the copied elements are kept. The target's own
            ' name and attributes stay.
            While iELTarget.ChildNodes.Count > 0
                iELTarget.RemoveChild(iELTarget.FirstChild)
            End While
            For Each th_Node As XmlNode In iELSource.ChildNodes
                If TypeOf th_Node Is XmlElement Then
                    Dim th_SavedNode As XmlNode = iELTarget.OwnerDocument.ImportNode(th_Node, True)
                    iELTarget.AppendChild(th_SavedNode)
                End If
            Next
        End Sub
        Public Shared Function replaceNode(ByVal iNode As XmlNode, ByVal iNewNode As XmlNode) As XmlNode
            ' A node from another document is deep-imported; a node already in this document is
            ' not copied, so if it is attached elsewhere InsertAfter moves it from there.
            If Not iNode.OwnerDocument Is iNewNode.OwnerDocument Then
                iNewNode = iNode.OwnerDocument.ImportNode(iNewNode, True)
            End If
            Dim th_PreviousSibling As XmlNode = iNode.PreviousSibling
            Dim th_Parent As XmlNode
            th_Parent = iNode.ParentNode
            th_Parent.RemoveChild(iNode)
            ' As in renameElement, inserting after the saved previous sibling, or at the front
            ' when that is Nothing, keeps the original position.
            th_Parent.InsertAfter(iNewNode, th_PreviousSibling)
            Return iNewNode
        End Function
        'end soSapSi-XMLKit
        '////////////////
        '6.2.2.2007: added iXMLRoot to define the parent, not the document, important for internal documents without document wrapper!!!
        Public Shared Function ConstructXPATH(ByVal iXMLTarget As XmlNode, ByVal iXMLRoot As XmlNode) As String
            ' Builds a relative, positional path from iXMLRoot down to iXMLTarget. Example: root
            ' <r> with children a, a, and target the second a, gives "a[2]"; with iXMLRoot set to
            ' Nothing, the walk goes to the top of the tree, and for a document it returns
            ' "r[1]/a[2]". Steps use the nodes' qualified names, so a caller's namespace manager
            ' must map the same prefixes.
            ConstructXPATH = ConstructCPath(iXMLRoot, iXMLTarget, String.Empty)
        End Function

        ''' <summary>
        ''' if iRoot is above iDescendant in the Xparse Tree recursively, also true if xmldoc = document...
        ''' </summary>
        Public Shared Function isParentOrSelfOf(ByVal iRoot As XmlNode, ByVal iDescendant As XmlNode) As Boolean
            ' Walks up the ParentNode chain; attributes have no ParentNode, so for an attribute
            ' descendant only identity gives True.
            Trace.Assert(Not iRoot Is Nothing AndAlso Not iDescendant Is Nothing)
            If iRoot Is iDescendant Then
                Return True
            Else
                If iDescendant.ParentNode Is Nothing Then
                    Return False
                Else
                    Return isParentOrSelfOf(iRoot, iDescendant.ParentNode)
                End If
            End If
        End Function

        ''' <summary>
        ''' Baut einen XPATH auf einer Hierarchie auf
        ''' </summary>
        ''' <param name="lcurr">Knoten, bei dem diese Funktion startet</param>
        ''' <returns>XPATH zum Element lCurr</returns>
        Private Shared Function ConstructSingleLevelXPath(ByVal lcurr As XmlNode) As String
            ' lcurr must be an element with a parent. The index counts preceding element siblings
            ' with the same local name and namespace, starting at 1, so the second b sibling
            ' becomes "b[2]" even when other elements sit in between.
            Dim setMemberIndex As Integer = 1
            For Each iNode As XmlNode In lcurr.ParentNode.ChildNodes
                'Attributes werden als Kindknoten behandelt
                If TypeOf iNode Is XmlElement Then
                    Dim th_ElementNode As XmlElement = CType(iNode, XmlElement)
                    'bei Equality ist der Index gefunden
                    If th_ElementNode Is lcurr Then
                        ConstructSingleLevelXPath = th_ElementNode.Name & _
                                                    "[" & _
                                                    setMemberIndex.ToString & _
                                                    "]"
                        Exit Function
                    ElseIf th_ElementNode.LocalName = lcurr.LocalName AndAlso th_ElementNode.NamespaceURI = lcurr.NamespaceURI Then
                        setMemberIndex += 1
                    End If
                End If
            Next
        End Function

        ''' <summary>
        ''' Constructs the XPATH for the given Node
        ''' </summary>
        ''' <param name="iXMLTarget">Node to create XPATH for</param>
        ''' <param name="iXMLRoot">Parent Element of Node</param>
        ''' <param name="iXPATHBelow">Entweder nicht gesetzt oder derzeitig konstruierter XPATH</param>
        ''' <returns>XPATH</returns>
        Private Shared Function ConstructCPath(ByVal iXMLRoot As XmlNode, ByVal iXMLTarget As XmlNode, _
                                    ByVal iXPATHBelow As String) As String
            ' Prepends one positional step per ancestor until the parent is iXMLRoot. When both
            ' are Nothing, i.e. the top of the tree was reached with no root given, a document
            ' adds no step and a detached top element adds its bare name without an index.
            Dim lcurr As XmlNode = iXMLTarget
            Dim lparent As XmlNode = iXMLTarget.ParentNode
            If lparent Is iXMLRoot Then
                If lparent Is Nothing Then
                    If iXMLTarget.NodeType = XmlNodeType.Document Then
                        Return iXPATHBelow
                    Else
                        If iXPATHBelow = String.Empty Then
                            Return lcurr.Name
                        Else
                            Return lcurr.Name & "/" & iXPATHBelow
                        End If
                    End If
                Else
                    If iXPATHBelow = String.Empty Then
                        Return ConstructSingleLevelXPath(lcurr)
                    Else
                        Return ConstructSingleLevelXPath(lcurr) & "/" & iXPATHBelow
                    End If
                End If
            Else
                If iXPATHBelow = String.Empty Then
                    Return ConstructCPath(iXMLRoot, lcurr.ParentNode, ConstructSingleLevelXPath(lcurr))
                Else
                    Return ConstructCPath(iXMLRoot, lcurr.ParentNode, ConstructSingleLevelXPath(lcurr) & "/" & iXPATHBelow)
                End If
            End If
        End Function

        ''' <summary>
        ''' Knoten sind zu sehen (haengen nicht nur irgendwie im Baum, sie sind doch im Dokument sichtbar)
        ''' </summary>
        ''' <param name="iNode">Ueberpruefter KNoten</param>
        ''' <returns>Dokument true, detached false</returns>
        ''' <remarks>Die Knoteneigenschaft ist transitiv und monoton, da diese Funktion als rekursive 
        ''' Bestimmung ausgelegt und implementiert ist (Umkehrung ist natuerl.nicht transitiv)</remarks>
        Public Shared Function isDetachedNode(ByVal iNode As XmlNode) As Boolean
            ' True for nodes whose ancestor chain does not reach an XmlDocument, e.g. an element
            ' made by CreateElement but never appended, or any attribute.
            Return Not isDocumentNode(iNode)
        End Function

        ''' <summary>
        ''' Knoten sind zu sehen (haengen nicht nur irgendwie im Baum, sie sind doch im Dokument sichtbar)
        ''' </summary>
        ''' <param name="iNode">Ueberpruefter KNoten</param>
        ''' <returns>Dokument true, detached false</returns>
        ''' <remarks>Die Knoteneigenschaft ist transitiv und monoton, da diese Funktion als rekursive 
        ''' Bestimmung ausgelegt und implementiert ist (Umkehrung ist natuerl.nicht transitiv)</remarks>
        Public Shared Function isDocumentNode(ByVal iNode As XmlNode) As Boolean
            ' Recurses up through ParentNode; the chain ends at either a document (True) or a
            ' parentless node (False).
            If iNode.NodeType = XmlNodeType.Document Then Return True
            If iNode.ParentNode Is Nothing Then
                Return False
            Else
                Return isDocumentNode(iNode.ParentNode)
            End If
        End Function

        ''' <summary>
        ''' Sind die Knoten im selben Subtree? (gleicher Dokumentenknoten, gleiche Wurzel)
        ''' </summary>
        ''' <param name="iNodeA">Knoten A</param>
        ''' <param name="iNodeB">Knoten B</param>
        ''' <returns>insbes.Dokument-Knoten sind immer in disem Sinne aus einem anderen Baum!</returns>
        Public Shared Function isSameSubtreeNodes(ByVal iNodeA As XmlNode, ByVal iNodeB As XmlNode) As Boolean
            ' Both nodes must share an owner document and the same topmost ancestor. A document
            ' and an element attached to it compare as True, since both resolve to that document;
            ' an attached and a detached node of the same document, or an attribute and any other
            ' node, compare as False.
            Trace.Assert(Not iNodeA Is Nothing AndAlso Not iNodeB Is Nothing)

            If Not getDocumentNode(iNodeA) Is getDocumentNode(iNodeB) OrElse Not getSubTreeRootNode(iNodeA) Is getSubTreeRootNode(iNodeB) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Liefert die Wurzel des Knotens, falls Doc-Node, dann selber
        ''' </summary>
        ''' <param name="iNode">Knoten</param>
        Public Shared Function getDocumentNode(ByVal iNode As XmlNode) As XmlDocument
            ' A document has no OwnerDocument, so it is returned as itself.
            If iNode.NodeType = XmlNodeType.Document Then
                Return DirectCast(iNode, XmlDocument)
            Else
                Return iNode.OwnerDocument
            End If
        End Function

        ''' <summary>
        ''' Exact negation of isSameSubtreeNodes.
        ''' </summary>
        Public Shared Function isDistinctSubtreeNodes(ByVal iNodeA As XmlNode, ByVal iNodeB As XmlNode) As Boolean
            Return Not isSameSubtreeNodes(iNodeA, iNodeB)
        End Function
        ''' <summary>
        ''' sucht nach der obersten Wurzel eines Baumes (bzw. der eines Dokumente, falls darueber noch eine Instanz liegt.
        ''' </summary>
        ''' <param name="iXMLNode">Knoten, der untersucht werden soll</param>
        ''' <returns>Wurzel des Baums</returns>
        Public Shared Function getSubTreeRootNode(ByVal iXMLNode As XmlNode) As XmlNode
            'Dokument...
            If iXMLNode.ParentNode Is Nothing Then
                ' The top ancestor is the XmlDocument for attached nodes and the topmost element
                ' of a detached fragment; an attribute is its own root, since it has no
                ' ParentNode.
                Return iXMLNode
            End If
            Return getSubTreeRootNode(iXMLNode.ParentNode)
        End Function

        ''' <summary>
        ''' Gerade mal ohne Namespace!
        ''' </summary>
        ''' <param name="iParentElement">User-Parent-Selector</param>
        ''' <param name="iToCopyXmlElement">Procedere-Element, hier wird jeder sichtbare Knoten im Dokument durchgegangen</param>
        Public Shared Sub CopyExternalNodeAndAddBelow(ByRef iParentElement As XmlElement, _
                                          ByRef iToCopyXmlElement As XmlElement, _
                                          Optional ByVal iKeepPrefix As Boolean = True, _
                                          Optional ByVal iKeepNamespace As Boolean = True, _
                                          Optional ByVal iPrefixesAndNamespacesAffectAtttributes As Boolean = False)
            ' Rebuilds the source tree inside iParentElement's document: each element is cloned
            ' with its attributes and direct text children, appended, and then its element
            ' children are copied recursively. Only XmlText nodes are copied, so comments, CDATA
            ' and whitespace nodes are dropped, and text comes before child elements:
            ' <p>a<b/>c</p> becomes <p>ac<b/></p>.
            Dim th_Out As XmlElement = CloneXmlElementFromReference(iParentElement, iToCopyXmlElement, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAtttributes)
            iParentElement.AppendChild(th_Out)

            If iToCopyXmlElement.HasChildNodes Then
                For Each th_Node As XmlNode In iToCopyXmlElement.ChildNodes
                    If TypeOf th_Node Is XmlElement Then
                        Dim th_XmlELement As XmlElement = CType(th_Node, XmlElement)
                        CopyExternalNodeAndAddBelow(th_Out, th_XmlELement, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAtttributes)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gerade mal ohne Namespace
        ''' </summary>
        Private Shared Function CloneXmlElementFromReference(ByRef iReferenceNamespaceXmlelement As XmlElement, _
                                           ByRef iToCloneXmlElement As XmlElement, _
                                           Optional ByVal iKeepPrefix As Boolean = True, _
                                           Optional ByVal iKeepNamespace As Boolean = True, _
                                           Optional ByVal iPrefixesAndNamespacesAffectAttributes As Boolean = False) As XmlElement
            ' The prefix and namespace each come either from the element being cloned or from the
            ' reference element, per the two flags; the new element is always created in the
            ' reference element's document.
            Dim th_Out As XmlElement
            If iKeepPrefix Then
                If iKeepNamespace Then
                    th_Out = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iToCloneXmlElement.Prefix, iToCloneXmlElement.LocalName, iToCloneXmlElement.NamespaceURI)
                Else
                    th_Out = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iToCloneXmlElement.Prefix, iToCloneXmlElement.LocalName, iReferenceNamespaceXmlelement.NamespaceURI)
                End If
            Else
                If iKeepNamespace Then
                    th_Out = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iReferenceNamespaceXmlelement.Prefix, iToCloneXmlElement.LocalName, iToCloneXmlElement.NamespaceURI)
                Else
                    th_Out = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iReferenceNamespaceXmlelement.Prefix, iToCloneXmlElement.LocalName, iReferenceNamespaceXmlelement.NamespaceURI)
                End If
            End If

            For Each th_Node As XmlAttribute In iToCloneXmlElement.Attributes
                Dim th_XAttribute As XmlAttribute = CloneXmlAttributeFromReference(iReferenceNamespaceXmlelement, th_Node, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAttributes)
                ' Only local name, namespace and value are passed on. With the default
                ' iPrefixesAndNamespacesAffectAttributes = False the clone was created from its
                ' qualified name alone, so a prefixed attribute such as a:id="5" arrives as id="5"
                ' in no namespace.
                th_Out.SetAttribute(th_XAttribute.LocalName, th_XAttribute.NamespaceURI, th_XAttribute.Value)
            Next

            For Each th_Node As XmlNode In iToCloneXmlElement.ChildNodes
                ' Only direct text children are copied here; element children are handled by the
                ' recursion in CopyExternalNodeAndAddBelow.
                If TypeOf th_Node Is XmlText Then
                    Dim th_XText As XmlText = CType(th_Node, XmlText)
                    Dim th_CloneText As XmlText = CloneXmlTextFromReference(iReferenceNamespaceXmlelement, th_XText)
                    th_Out.AppendChild(th_CloneText)
                End If

            Next

            Return th_Out
        End Function

        ''' <summary>
        ''' kopiert, was der Horzout sieht
        ''' </summary>
        Private Shared Function CloneXmlTextFromReference(ByRef iReferenceXmlElement As XmlElement, ByRef iToCloneTextNode As XmlText) As XmlText
            ' A new text node with the same text, owned by the reference element's document.
            Dim th_Clone As XmlText = iReferenceXmlElement.OwnerDocument.CreateTextNode(iToCloneTextNode.InnerText)
            Return th_Clone
        End Function
        Private Shared Function CloneXmlAttributeFromReference(ByRef iReferenceXmlElement As XmlElement, _
                                                               ByRef iToCloneXmlAttribute As XmlAttribute, _
                                           Optional ByVal iKeepPrefix As Boolean = True, _
                                           Optional ByVal iKeepNamespace As Boolean = True, _
                                           Optional ByVal iPrefixesAndNamespacesAffectAttributes As Boolean = False) As XmlAttribute
            Dim th_Clone As XmlAttribute

            ' When the flag is set, the same four-way prefix and namespace choice as for elements
            ' applies; otherwise the attribute is created only from its qualified name.
            If iPrefixesAndNamespacesAffectAttributes Then
                If iKeepPrefix Then
                    If iKeepNamespace Then
                        th_Clone = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Prefix, iToCloneXmlAttribute.LocalName, iToCloneXmlAttribute.NamespaceURI)
                    Else
                        th_Clone = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Prefix, iToCloneXmlAttribute.LocalName, iReferenceXmlElement.NamespaceURI)
                    End If
                Else
                    If iKeepNamespace Then
                        th_Clone = iReferenceXmlElement.OwnerDocument.CreateAttribute(iReferenceXmlElement.Prefix, iToCloneXmlAttribute.LocalName, iToCloneXmlAttribute.NamespaceURI)
                    Else
                        th_Clone = iReferenceXmlElement.OwnerDocument.CreateAttribute(iReferenceXmlElement.Prefix, iToCloneXmlAttribute.LocalName, iReferenceXmlElement.NamespaceURI)
                    End If
                End If
            Else
                th_Clone = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Name)
            End If
            th_Clone.Value = iToCloneXmlAttribute.Value
            Return th_Clone
        End Function

        Public Shared Function getFirstElementChildNode(ByVal iNode As XmlNode) As XmlElement

            ' Skips text, whitespace, comment and other non-element children; returns Nothing when
            ' no child is an element.
            Dim th_Node As XmlNode = iNode.FirstChild
            While Not th_Node Is Nothing AndAlso Not th_Node.NodeType = XmlNodeType.Element
                th_Node = th_Node.NextSibling
            End While
            Return CType(th_Node, XmlElement)
        End Function


        'this class represents the common structure for ABAP codes appearing within ABAP command xml structures
        Public Class ABAPXML
            ''' <summary>
            ''' Returns the text of the first child whose qualified Name equals iNAME; a Nothing
            ''' element or no match gives "", so callers cannot tell a missing column from an empty
            ''' one. The For Each casts every child to XmlElement, so iEL is expected to contain
            ''' element children only.
            ''' </summary>
            Public Shared Function GetChildValue(ByVal iEL As XmlElement, ByVal iNAME As String) As String
                If iEL Is Nothing Then Return ""

                For Each th_Column As XmlElement In iEL.ChildNodes
                    If th_Column.Name = iNAME Then
                        Return th_Column.InnerText
                    End If
                Next
                BExTrace.WriteLine(TraceLevel.Verbose, " Column not found : " & iNAME & "in " & iEL.OuterXml)
                Return ""
            End Function

            ''' <summary>
            ''' An empty or missing column and text Integer.Parse rejects both give iDefault; "007"
            ''' gives 7.
            ''' </summary>
            Public Shared Function GetChildValueInt(ByVal iEL As XmlElement, ByVal iName As String, ByVal iDefault As Integer) As Integer
                Dim th_strng As String = GetChildValue(iEL, iName)
                If th_strng = String.Empty Then
                    Return iDefault
                Else
                    Try
                        Return Integer.Parse(th_strng)
                    Catch
                        Return iDefault
                    End Try
                End If
            End Function

            ''' <summary>
            ''' Non-empty text is converted by BExTypeConversions.StringToBool.
            ''' </summary>
            Public Shared Function GetChildValueBool(ByVal iEL As XmlElement, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
                Dim th_strng As String = GetChildValue(iEL, iName)
                ' A missing column or an empty value gives iDefault.
                If th_strng = String.Empty Then Return iDefault
                Return BExTypeConversions.StringToBool(th_strng)
            End Function

        End Class


        ''' <summary>
        ''' Holds a path as a list of BExXPNode steps that MakeNodeSafe walks by index and rebuilds
        ''' as partial paths with Substring.
        ''' </summary>
        Public Class BExXPath
            Private mStrValue As String
            Private mList As ArrayList
            Public Sub New(ByVal istr As String) '' String ohne Kontrolle
                ' Splitting happens on every "/", even inside brackets, so predicates must not
                ' contain "/"; empty pieces are skipped, so "/a//b/" gives the two steps a and b.
                Dim th_ar_str As String() = istr.Split("/"c)
                mList = New ArrayList
                For i As Integer = 0 To th_ar_str.Length - 1
                    If th_ar_str(i) <> "" Then
                        mList.Add(New BExXPNode(th_ar_str(i)))
                    End If
                Next
            End Sub
            ''' <summary>
            ''' Setting Length truncates the path to its first Value steps; a value above the
            ''' current count or below zero makes RemoveRange throw.
            ''' </summary>
            Public Property Length() As Integer
                Get
                    Return mList.Count
                End Get
                Set(ByVal Value As Integer)
                    mList.RemoveRange(Value, mList.Count - Value)
                End Set
            End Property
            ''' <summary>
            ''' Zero-based step access; MakeNodeSafe reads steps through it as th_XPath(i).
            ''' </summary>
            Default Public ReadOnly Property PathItem(ByVal iValue As Integer) As BExXPNode
                Get
                    Return CType(mList.Item(iValue), BExXPNode)
                End Get
            End Property
            Public Function Substring(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
                Dim Res As String = ""
                If iEnd = -1 Then iEnd = mList.Count - 1
                For i As Integer = iFrom To iEnd
                    If i <> iFrom Then
                        Res = Res & "/" & CType(mList(i), BExXPNode).Str
                    Else
                        Res = Res & CType(mList(i), BExXPNode).Str
                    End If

                Next
                Return Res

            End Function
            Public Function SubstringExpanded(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
                Dim Res As String = ""
                If iEnd = -1 Then iEnd = mList.Count - 1
                For i As Integer = iFrom To iEnd
                    If i <> iFrom Then
                        Res = Res & "/" & CType(mList(i), BExXPNode).StrExpanded
                    Else
                        Res = Res & CType(mList(i), BExXPNode).StrExpanded
                    End If
                Next
                Return Res
            End Function
            Public Function SubstringCompact(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
                Dim Res As String
                If iEnd = -1 Then iEnd = mList.Count - 1
                For i As Integer = iFrom To iEnd
                    Res = Res & "/" & CType(mList(i), BExXPNode).StrCompact
                Next
                Return Res
            End Function

            ''' <summary>
            ''' One path step, classified as plain element, positional collection or attribute, with
            ''' its name, optional predicate text and optional position.
            ''' </summary>
            Public Class BExXPNode
                Public Const cElement As String = "param"
                Public Const cAttributeName As String = "name"
                Public XPNodeType As EnumXPNodeType
                Private mAttribString As String
                Private mStrElement As String
                Private mStrCount As String
                Public CollectionCount As Integer
                Public ReadOnly Property AttribString() As String
                    Get
                        Return mAttribString
                    End Get
                End Property
                Public ReadOnly Property IsCollection() As Boolean
                    Get
                        Return XPNodeType = EnumXPNodeType.collection
                    End Get
                End Property
                Public ReadOnly Property IsAttribute() As Boolean
                    Get
                        Return XPNodeType = EnumXPNodeType.attribute
                    End Get
                End Property
                Public Sub New(ByVal i As String) '' String ohne Kontrolle, Path Item e. B. param[@name='count']
                    XPNodeType = EnumXPNodeType.node
                    mAttribString = ""
                    mStrElement = ""
                    mStrCount = ""
                    CollectionCount = 0

                    Dim index As Integer
                    index = i.IndexOf("[")
                    ' From here AttribString stays Nothing for steps without a predicate; the
                    ' comparisons with String.Empty in SetAttributes, ElementQuery and Str treat
                    ' Nothing as equal to an empty string.
                    mAttribString = Nothing

                    If index <> -1 Then

                        Dim th_index2 As Integer = i.IndexOf("[", index + 1)
                        If th_index2 <> -1 Then
                            Dim Index2 As Integer = i.IndexOf("]", index)
                            If Index2 < 0 Then
                                'error !!!
                            End If
                            ' With two brackets the predicate is the text between the first "["
                            ' and the first "]", and everything from the second "[" to the end,
                            ' e.g. "[3]", is kept as mStrCount.
                            mAttribString = i.Substring(index + 1, Index2 - index - 1)
                            mStrElement = i.Substring(0, index)
                            index = th_index2
                            mStrCount = i.Substring(index)
                            XPNodeType = EnumXPNodeType.collection
                            ' Removing the first and last characters of "[3]" leaves "3" as
                            ' CollectionCount.
                            CollectionCount = Integer.Parse(mStrCount.Substring(1, mStrCount.Length - 2))
                        ElseIf i(index + 1) = "@" Then
                            ' The step must end in "]": the predicate is taken as the text between
                            ' "[" and the last character, so "a[@k='v']" yields "@k='v'".
                            mAttribString = i.Substring(index + 1, i.Length - index - 2)
                            XPNodeType = EnumXPNodeType.node
                            mStrElement = i.Substring(0, index)
                        Else
                            mStrElement = i.Substring(0, index)
                            mStrCount = i.Substring(index)

                            XPNodeType = EnumXPNodeType.collection
                            CollectionCount = Integer.Parse(mStrCount.Substring(1, mStrCount.Length - 2))
                        End If
                    Else
                        If i.StartsWith("@") Then
                            XPNodeType = EnumXPNodeType.attribute
                            mStrElement = i.Substring(1)
                        Else
                            XPNodeType = EnumXPNodeType.node
                            mStrElement = i
                        End If
                    End If
                End Sub

                Public ReadOnly Property Element() As String
                    Get
                        Return mStrElement
                    End Get
                End Property

                Public ReadOnly Property Prefix() As String
                    Get
                        ' Only a colon at position 1 or later counts, so ":x" has no prefix; the
                        ' prefix is the text before the first colon.
                        If mStrElement.IndexOf(":"c) >= 1 Then
                            Return mStrElement.Split(":"c).GetValue(0)
                        Else
                            Return ""
                        End If
                    End Get
                End Property
                ''' <summary>
                ''' gibt den  Prefix nicht nur, sondern auch den Doppelpunkt
                ''' Dann gibt es bei einem Hauptnamenraum nichts zurueck
                ''' </summary>
                Friend ReadOnly Property PrefixDP() As String
                    Get
                        ' Returns "p:" or an empty string, so "p:" & LocalName rebuilds the
                        ' qualified name that MakeNodeSafe passes to CreateElement, and an
                        ' unprefixed step gets no colon.
                        If mStrElement.IndexOf(":"c) >= 1 Then
                            Return CStr(mStrElement.Split(":"c).GetValue(0)) & ":"
                        Else
                            Return ""
                        End If
                    End Get
                End Property
                Friend ReadOnly Property ElementQuery() As String
                    Get
                        ' Keeps the predicate but not the position, so MakeNodeSafe can count all
                        ' existing siblings matching "row[@k='v']" before padding up to
                        ' CollectionCount.
                        If AttribString = String.Empty Then
                            Return Element
                        Else
                            Return Element & "[" & AttribString & "]"
                        End If
                    End Get
                End Property
                Public ReadOnly Property LocalName() As String
                    Get
                        ' Takes the second colon-separated part, so "a:b" gives "b", and "a:b:c"
                        ' also gives "b".
                        If mStrElement.IndexOf(":"c) >= 1 Then
                            Return mStrElement.Split(":"c).GetValue(1)
                        Else
                            Return mStrElement
                        End If
                    End Get
                End Property
                Public ReadOnly Property StrExpanded() As String
                    Get
                        ' Example: step "y[2]" gives "param[@name='y'][2]"; an attribute predicate
                        ' of the step is not carried over.
                        Return cElement & "[@" & cAttributeName & "='" & mStrElement & "']" & mStrCount
                    End Get
                End Property
                Public ReadOnly Property StrExpandedElement() As String
                    Get
                        ' As StrExpanded but without the position, e.g. "param[@name='y']".
                        Return cElement & "[@" & cAttributeName & "='" & mStrElement & "']"
                    End Get
                End Property

                Public ReadOnly Property StrCompact() As String
                    Get
                        ' Name plus position only, e.g. "b[2]" for "b[@k='v'][2]".
                        Return mStrElement & mStrCount
                    End Get
                End Property
                Public ReadOnly Property Str() As String
                    Get
                        ' Rebuilds the step text as parsed: "@c" for attributes, otherwise name,
                        ' predicate and position, so "a[@k='v'][2]" comes back unchanged.
                        ' Substring joins these texts, which makes MakeNodeSafe's existence probes
                        ' select exactly what the caller wrote.
                        If IsAttribute Then Return "@" & mStrElement
                        If mAttribString = String.Empty Then
                            Return mStrElement & mStrCount
                        Else
                            Return mStrElement & "[" & mAttribString & "]" & mStrCount
                        End If
                    End Get
                End Property
                ''' <summary>
                ''' node is a single element, optionally with a predicate; collection carries a
                ''' positional count and makes MakeNodeSafe append siblings up to that count;
                ''' attribute marks an @ step.
                ''' </summary>
                Public Enum EnumXPNodeType
                    node = 1
                    collection = 2
                    attribute = 3
                End Enum
            End Class
        End Class
    End Class

End Namespace
