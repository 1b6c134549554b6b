' Parses rule files made of command lines into transformation commands and runs them against one
' shared, keyed store of XML documents. ExecuteRule reads the rule file line by line and passes
' each line to BExXSLCommand.GetCommand, keeping only non-skipped commands in a BExXMLCommands
' list. XMLExec then runs each xslt command: it looks up the input and stylesheet documents by
' key, transforms them, and stores the result under the output key so later commands can read it.
' The rule's result is the document named by RULEOUTPUT, or else the last output key, or else
' RULEINPUT. Each xslt command gets its own argument list, copied from the caller's arguments and
' extended with its inline name=value pairs.
#Region "Imports"

#End Region

Namespace BExXMLServices

#Region "Basic classes"

  ''' <summary>
  ''' One parsed rule line; XSLCmdParse fills every field from the text of the line.
  ''' </summary>
  Public Class BExXSLCommand


    ''' <summary>
    ''' Skip marks lines that yield no command, which are rem lines and unknown verbs. Copy lines
    ''' are recognised, but XMLExec only acts on xslt.
    ''' </summary>
    Public Enum XSLCmdTypes
      Skip = 1
      xslt = 2
      copy = 3
    End Enum

    ''' <summary>
    ''' Decides both whether GetCommand returns the command and whether XMLExec transforms anything.
    ''' </summary>
    Public cmdType As XSLCmdTypes

    ''' <summary>
    ''' Input, xsl and output are keys into BExXThree.XMLDocs, formed after the context prefix is
    ''' added and replacements are applied.
    ''' </summary>
    Public input As String
    Public xsl As String
    Public output As String

    ''' <summary>
    ''' Kept exactly as given, with its original case; ToFile writes it into the trace record.
    ''' </summary>
    Public cmdline As String
    ''' <summary>
    ''' Only set for msxsl commands; copy and skipped commands leave it Nothing.
    ''' </summary>
    Public args As BExXSLTArgumentList
    ''' <summary>
    ''' NONXML makes XMLExec store a BExTextDoc instead of an XML document.
    ''' </summary>
    Public NonXMLOutput As BExXMLDoc.ENUMXSLTransformationType

    Public argstrings() As String

    ''' <summary>
    ''' Returns Nothing for Skip, so callers simply drop comment lines and unknown verbs; for
    ''' example, "rem note" gives Nothing.
    ''' </summary>
    Public Shared Function GetCommand(iCmdline As String, iContext As String, iEnvArgs As BExXSLTArgumentList) As BExXSLCommand
      Dim lCmd As New BExXSLCommand(iCmdline, iContext, iEnvArgs)
      If lCmd.cmdType = XSLCmdTypes.Skip Then Return Nothing
      Return lCmd
    End Function

    ''' <summary>
    ''' Private, so every command is built through GetCommand.
    ''' </summary>
    Private Sub New(iCmdline As String, iContext As String, iEnvArgs As BExXSLTArgumentList)
      XSLCmdParse(iCmdline, iContext, iEnvArgs)

    End Sub


    ''' <summary>
    ''' Verbs are matched on a lowercased copy, so "MSXSL" works, but tokens are cut from the
    ''' original cmd so file names and values keep their case.
    ''' </summary>
    Sub XSLCmdParse(cmd As String, context As String, iEnvArgs As BExXSLTArgumentList)
      cmdline = cmd
      Dim lcmd As String = cmd.ToLower

      If lcmd.StartsWith("rem") Then
        cmdType = XSLCmdTypes.Skip
        Return
      End If

      If lcmd.StartsWith("copy") Then
        cmdType = XSLCmdTypes.copy
        Return

      End If


      Dim mInput, mOutput, mXsl As String

      If lcmd.StartsWith("msxsl") Then
        cmdType = XSLCmdTypes.xslt

        ' Tested before msxsl40 and msxsl, since "msxsl" is a prefix of both; "msxsl2nonxml a.xml
        ' b.xsl -o c.txt" gives NONXML and leaves " a.xml b.xsl -o c.txt".
        If lcmd.StartsWith("msxsl2nonxml") Then
          NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.NONXML
          lcmd = lcmd.Remove(0, "msxsl2nonxml".Length)
          cmd = cmd.Remove(0, "msxsl2nonxml".Length)
        ElseIf lcmd.StartsWith("msxsl40") Then
          NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.Standard
          lcmd = lcmd.Remove(0, "msxsl40".Length)
          cmd = cmd.Remove(0, "msxsl40".Length)
        Else
          NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.Standard
          lcmd = lcmd.Remove(0, "msxsl".Length)
          cmd = cmd.Remove(0, "msxsl".Length)
        End If


        Dim nextarg As Boolean, argno As Integer
        ' Split() with no arguments splits on whitespace, so repeated spaces give empty tokens,
        ' which the loop skips.
        Dim arr() As String = cmd.Split()

        nextarg = False
        argno = 0
        ' Inline parameters are added to this copy, which becomes the command's own list.
        args = iEnvArgs.GetCopy
        For Each lArg As String In arr
          If lArg = "" Then Continue For

          ' The token after "-o" is the output key; "-o out.xml" sets mOutput to "out.xml".
          If nextarg Then
            mOutput = lArg
            nextarg = False
          Else
            If lArg.StartsWith("-o") Then
              nextarg = True
            Else
              ' Other dash options are ignored.
              If lArg.StartsWith("-") Then Continue For ' option
              ' otherwise processed options
              If argno = 0 Then
                ' Positional tokens are taken in order: the first is the input and the second is
                ' the stylesheet. Later ones count only as name=value parameters.
                mInput = lArg
                argno = argno + 1
              ElseIf argno = 1 Then
                mXsl = lArg
                argno = argno + 1
              Else ' check for additional arguments
                ' The "=" must come after at least one character, so "=x" is ignored.
                If lArg.IndexOf("=") > 0 Then
                  ' parameter=value or parameter='value'
                  ' If value is '' treat it as ""
                  Dim mParams() As String

                  ' "title='Report'" gives ("title", "Report"), and "x=''" gives ("x", "").
                  mParams = lArg.Split("="c)
                  If mParams(1) = "''" Then
                    mParams(1) = ""
                  ElseIf mParams(1).StartsWith("'") AndAlso mParams(1).EndsWith("'") Then
                    mParams(1) = mParams(1).Substring(1, mParams(1).Length - 2)
                  End If

                  ' Values whose name contains FILE get the temporary-name and
                  ' RULEINPUT/RULEOUTPUT handling; other values stay unchanged.
                  mParams(1) = ReplaceStandardArgs(mParams(1), args, mParams(0))
                  ' A name already in args keeps its value, so a parameter passed in from outside
                  ' wins over an inline one.
                  If Not args.HasParam(mParams(0), "") Then
                    args.AddParam(mParams(0), mParams(1))
                  End If
                End If
              End If
            End If
          End If
        Next

        ' The context, which is the rule file's directory, is joined directly to each file token
        ' before replacement.
        input = ReplaceStandardArgs(context & mInput, args, "")
        output = ReplaceStandardArgs(context & mOutput, args, "")
        xsl = ReplaceStandardArgs(context & mXsl, args, "")

      Else
        ' Unknown verbs are traced and treated like rem lines.
        BExTrace.WriteLine("Unknown XMLCommand : " & cmd)
        cmdType = XSLCmdTypes.Skip
        Return
      End If

    End Sub
    ''' <summary>
    ''' Only file names are rewritten, meaning an empty iName or one containing FILE. A name
    ''' containing "temporary" or "TEMPORARY" maps to a generated temp key, and FileNameDic makes
    ''' the same string always map to the same key. That way one command's temporary output and a
    ''' later command's input point at the same document.
    ''' </summary>
    Public Function ReplaceStandardArgs(iInpString As String, cArgs As BExXSLTArgumentList, iName As String) As String
      If iName = "" Or iName.IndexOf("FILE") >= 0 Then
        ' file Names Processing
        Dim lStr As String

        If iInpString.IndexOf("temporary") >= 0 Or iInpString.IndexOf("TEMPORARY") >= 0 Then
          'Convert temporary file name to unique key
          If cArgs.FileNameDic.ContainsKey(iInpString) Then
            lStr = cArgs.FileNameDic(iInpString)
          Else
            lStr = BExXThree.GetTempKey("", ".xhtml")
            cArgs.FileNameDic.Add(iInpString, lStr)
          End If
        Else
          lStr = iInpString
        End If

        ' If the name contains one of these tags, it is replaced by the parameter's value;
        ' RULEINPUT is checked first, then RULEOUTPUT.
        lStr = ReplaceParameter(lStr, "RULEINPUT", args.GetParam("RULEINPUT", ""))
        lStr = ReplaceParameter(lStr, "RULEOUTPUT", args.GetParam("RULEOUTPUT", ""))

        Return lStr
      End If

      Return iInpString

    End Function
    ''' <summary>
    ''' When the tag appears in all upper or all lower case, the whole string is replaced, not only
    ''' the tag. For example, "rules/ruleoutput.xml" with the value "res" becomes "res". A Nothing
    ''' value leaves the string unchanged.
    ''' </summary>
    Private Function ReplaceParameter(lStr As String, tag As String, value As String) As String
      If value Is Nothing Then Return lStr
      If lStr.IndexOf(tag.ToUpper) >= 0 Or lStr.IndexOf(tag.ToLower) >= 0 Then
        Return value
      End If
      Return lStr
    End Function

    ''' <summary>
    ''' Writes a UTF-8 trace record: a CMD element holding INPUT, XSL, OUTPUT, the serialized
    ''' PARAMETERS and CMDLINE. It creates the directory first and needs args to be set, so only
    ''' msxsl commands can be written.
    ''' </summary>
    Sub ToFile(fn As String)
      fn = BExFileServices.ResolveFilename(fn)
      BExFileServices.CreatePathFull(BExFileServices.ExtractPath(fn))
      Dim w As New System.Xml.XmlTextWriter(fn, System.Text.Encoding.UTF8)
      w.WriteStartDocument(True)
      w.WriteStartElement("BI", "CMD", BExXThree.BINamespaceURI)
      w.WriteElementString("INPUT", BExXThree.BINamespaceURI, input)
      w.WriteElementString("XSL", BExXThree.BINamespaceURI, xsl)
      w.WriteElementString("OUTPUT", BExXThree.BINamespaceURI, output)
      w.WriteStartElement("PARAMETERS", BExXThree.BINamespaceURI)
      args.XMLSerialize(w)
      w.WriteEndElement()
      w.WriteElementString("CMDLINE", BExXThree.BINamespaceURI, cmdline)
      w.WriteEndElement()
      w.Close()

    End Sub


  End Class

  ''' <summary>
  ''' Typed indexer over ArrayList; Add still accepts any object, and the getter casts it back.
  ''' </summary>
  Public Class BExXMLCommands
    Inherits ArrayList
    Public Sub New()
      MyBase.New()
    End Sub
    Default Public Shadows Property Item(ByVal iIndex As Integer) As BExXSLCommand
      Get
        Return CType(MyBase.Item(iIndex), BExXSLCommand)
      End Get
      Set(ByVal Value As BExXSLCommand)
        MyBase.Item(iIndex) = Value
      End Set
    End Property
  End Class


#End Region

#Region "Service XML Exec"
  Public Class BExXThree

    Protected Shared oTheImp As System.Xml.XmlImplementation

    ''' <summary>
    ''' Shared by every caller; the Document setter and RemoveDocument lock it while changing it.
    ''' </summary>
    Private Shared mXMLDocuments As New BExXMLDocDictionary
    Public Shared BINamespaceURI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

    Public Shared ReadOnly Property XMLDocs() As BExXMLDocDictionary
      Get
        Return mXMLDocuments
      End Get
    End Property

    Protected Shared oNiceHTML As Boolean = False

    Public Shared Property NiceHTML() As Boolean
      Get
        Return (oNiceHTML)
      End Get
      Set(ByVal Value As Boolean)
        oNiceHTML = Value
      End Set
    End Property

    ''' <summary>
    ''' Set by StdException and read by ErrorHTML to report the most recent failure.
    ''' </summary>
    Private Shared mLastException As Exception = Nothing
    ''' <summary>
    ''' Each counter goes up by one per key request, so successive keys differ.
    ''' </summary>
    Private Shared keyscratchno As Integer = 0
    Private Shared keysessionno As Integer = 0


#Region "XMLExec Interface"

#Region "Rule Interface Legacy"
    ''' <summary>
    ''' res holds the output key of the last xslt command and lArgs its parameters, whose RULEOUTPUT
    ''' names the result. Without an xslt command, the rule gives back its RULEINPUT.
    ''' </summary>
    Public Shared Function XMLExec(cmds As BExXMLCommands, iSource As BExXMLDoc, xArgs As BExXSLTArgumentList, Optional iNonXML As Boolean = False) As BExXMLDoc
      If iSource IsNot Nothing Then
        iSource.ToCacheIfNeeded()
      End If

      Dim lcmd As BExXSLCommand
      ' RULEINPUT is the result when the rule contains no xslt command.
      Dim res As String = xArgs.GetParam("RULEINPUT", "")
      Dim lArgs As BExXSLTArgumentList = xArgs
      ' Commands run in file order, so later ones can read documents earlier ones stored by key.
      For Each lcmd In cmds
        XMLExec(lcmd)
        If lcmd.cmdType = BExXSLCommand.XSLCmdTypes.xslt Then
          res = lcmd.output
          lArgs = lcmd.args
        End If

      Next

      ' The RULEOUTPUT of the last xslt command's argument list takes precedence over its output
      ' key.
      If lArgs.GetParam("RULEOUTPUT", "") <> "" Then
        Return Document(lArgs.GetParam("RULEOUTPUT", ""))
      Else
        Return Document(res)
      End If

    End Function

    ''' <summary>
    ''' Only xslt commands do anything. With verbose tracing, the command, stylesheet, input and
    ''' result are also written to a fresh trace directory.
    ''' </summary>
    Public Shared Sub XMLExec(cmd As BExXSLCommand)
      If cmd.cmdType = BExXSLCommand.XSLCmdTypes.xslt Then

        ' Assigned only under verbose tracing and read only under the same condition.
        Dim mCmdDir As String
        If BExTrace.TrcApp.TraceVerbose Then
          mCmdDir = GetUniqueTraceDir(cmd.xsl)

          cmd.ToFile(BExXThree.GetTraceKey(mCmdDir, ".cmd.xml"))
          XMLDocs.ItemSafe(cmd.xsl).ToFile(BExXThree.GetTraceKey(mCmdDir, ".xsl"), True)
          XMLDocs.ItemSafe(cmd.input).ToFile(BExXThree.GetTraceKey(mCmdDir, ".inp.xml"), True)
        End If

        Select Case cmd.NonXMLOutput

          Case BExXMLDoc.ENUMXSLTransformationType.NONXML
            ' For NONXML, the transform result is cast to BExTextDoc before it is stored.
            Dim mtxt As BExTextDoc = CType(XMLDocs.ItemSafe(cmd.input).Transform(XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput), BExTextDoc)
            If BExTrace.TrcApp.TraceVerbose Then
              mtxt.ToFile(BExXThree.GetTraceKey(mCmdDir, ".out.nonxml"), True)
            End If
            XMLDocs.AddSafe(cmd.output, mtxt)

          Case Else
            Dim mdoc As BExXMLDoc = XMLDocs.ItemSafe(cmd.input).Transform(XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput)
            If BExTrace.TrcApp.TraceVerbose Then
              mdoc.ToFile(BExXThree.GetTraceKey(mCmdDir, ".out.xml"), True)
            End If

            ' Stored under the output key, replacing any earlier entry, for later commands and for
            ' Document lookups.
            XMLDocs.AddSafe(cmd.output, mdoc)


        End Select

      End If
    End Sub
#End Region

    Public Shared Function ExecuteRule(fn As String, iSource As BExXMLDoc, iArgs As BExXSLTArgumentList, _
                Optional iNONXML As Boolean = False) As BExXMLDoc

      ' Locks on the file name string, so runs of a rule with that same string object are
      ' serialized.
      SyncLock (fn)
        ' The rule directory and the two fixed base URIs are added for the commands and
        ' stylesheets to use.
        iArgs.AddParam("CONTEXTDIR", "", BExFileServices.ExtractPath(fn))
        iArgs.AddParam("CONTEXTBWURI", "", "bwcontexturi://")
        iArgs.AddParam("ROOTBWURI", "", "bwrooturi://")

        Dim lRule As String = iArgs.GetParam("RULEINPUT", "")
        ' RULEINPUT is filled from the source's URN only when the caller left it unset and the URN
        ' is non-empty.
        If lRule Is Nothing OrElse lRule Is "" Then
          If iSource IsNot Nothing Then
            If iSource.URN <> "" Then
              iArgs.AddParam("RULEINPUT", "", iSource.URN)
            End If
          End If
        End If
        Dim lReader As System.IO.TextReader
        Try
          ' Any failure to open the rule is traced and rethrown as BExXMLServiceException naming
          ' the rule.
          lReader = BExFileServices.GetTextReader(fn)
        Catch fnf As System.IO.FileNotFoundException
          BExTrace.Write("Ex" & fn & fnf.ToString)
          Throw New BExXMLServiceException("Exception processing rule " & fn, fnf)
        Catch ex As Exception
          BExTrace.Write("Ex" & fn & " " & ex.ToString)
          Throw New BExXMLServiceException("Exception processing rule " & fn, ex)
        End Try
        Dim cmds As New BExXMLCommands
        Dim lcmd As BExXSLCommand

        ' Every line is parsed against the same iArgs, with the rule file's directory as context,
        ' until Peek reports the end of the stream.
        Do While lReader.Peek() >= 0
          lcmd = BExXSLCommand.GetCommand(lReader.ReadLine(), BExFileServices.ExtractPath(fn), iArgs)
          If lcmd IsNot Nothing Then cmds.Add(lcmd)
        Loop
        lReader.Close()
        ExecuteRule = XMLExec(cmds, iSource, iArgs, iNONXML)
      End SyncLock
    End Function

    Public Shared Function ExecuteRuleNONXML(fn As String, iSource As BExXMLDoc, iArgs As BExXSLTArgumentList) As BExTextDoc
      ' Calls ExecuteRule with the non-XML flag set; text output itself comes from msxsl2nonxml
      ' lines.
      Return ExecuteRule(fn, iSource, iArgs, True)
    End Function

#End Region

#Region "XML Services"

    ''' <summary>
    ''' Always throws. The message gets the file name on its own line when one is given, and the
    ''' exception is kept for ErrorHTML.
    ''' </summary>
    Friend Shared Sub StdException(str As String, ex As Exception, Optional fn As String = "")
      Dim lStr As String
      If fn <> "" Then
        lStr = str & vbLf & "Filename=" & fn & vbLf
      Else
        lStr = str
      End If

      BExTrace.Write(lStr & "Err:" & ex.ToString)

      mLastException = New BExXMLServiceException(lStr, ex)
      Throw mLastException
    End Sub
    ''' <summary>
    ''' Builds an HTML error page with the last unique trace directory and the message, source and
    ''' stack of mLastException and of its inner exception.
    ''' </summary>
    Public Shared Function ErrorHTML() As String
      Dim mHTML As String = ("<html> <body> " & _
        "Your last operation terminated " & vbNewLine & _
        " unexpectedly, please tell us about the cause <br>" & vbCrLf & _
        "<br /> LastTraceDir = " & BExFileServices.LastUniqueTraceDir() & vbNewLine & _
        "<br /><form action='c:\mailme.exe'><input type='button' value='ignore' name='B3'><input type='submit' value='Mail SAP' name='B1'></form> " & vbNewLine)
      If mLastException IsNot Nothing Then
        mHTML = mHTML & mLastException.ToString & _
                  vbNewLine & "<br>Message: " & mLastException.Message & _
                    vbNewLine & "<br>Source : " & mLastException.Source & _
                    vbNewLine & "<br>Stack : " & mLastException.StackTrace & vbNewLine

        If mLastException.InnerException IsNot Nothing Then
          mHTML = mHTML & "<p>Inner Exception: <br>Message: " & mLastException.InnerException.Message & _
                    vbNewLine & "<br>Source : " & mLastException.InnerException.Source & _
                    vbNewLine & "<br>Stack : " & mLastException.InnerException.StackTrace & vbNewLine
        End If

      End If
      mHTML = mHTML & "</body></html>"
      Return mHTML
    End Function

    ''' <summary>
    ''' Writes ErrorHTML to a new scratch .html file and returns a URL for it.
    ''' </summary>
    Public Shared Function ErrorURL() As String
      Dim mHTML As String
      Dim mFN As String
      ErrorURL = ""

      mHTML = ErrorHTML()
      mFN = BExFileServices.GetScratchFilename(".html")
      BExFileServices.StringToFile(mFN, mHTML)
      ErrorURL = BExFileServices.ResolveFilenameAsURL(mFN)

    End Function

    ''' <summary>
    ''' Removing an absent key does nothing.
    ''' </summary>
    Public Shared Sub RemoveDocument(fn As String)
      SyncLock mXMLDocuments
        If mXMLDocuments.ContainsKey(fn) Then mXMLDocuments.Remove(fn)
      End SyncLock
    End Sub

    ' look here for the XML entity that is called by the fn
    Public Shared Property Document(fn As String) As BExXMLDoc
      Get
        ' Reads without taking the lock the setter uses.
        Return mXMLDocuments.ItemSafe(fn)
      End Get
      Set(Value As BExXMLDoc)
        SyncLock mXMLDocuments
          ' An existing key is replaced rather than raising a duplicate-key error; both steps are
          ' traced.
          If mXMLDocuments.ContainsKey(fn) Then
            BExTrace.WriteLine("Remove Duplicate key " & fn)
            mXMLDocuments.Remove(fn)
          End If
          BExTrace.WriteLine("Add " & fn)
          mXMLDocuments.Add(fn, Value)

        End SyncLock
      End Set
    End Property

    ''' <summary>
    ''' Each read creates a new resolver; the overloads pass a context directory or XSLT arguments.
    ''' </summary>
    Public Shared ReadOnly Property theResolver() As System.Xml.XmlResolver
      Get
        Return (New BExXMLResolver)
      End Get
    End Property

    Public Shared ReadOnly Property theResolver(contextdir As String) As System.Xml.XmlResolver
      Get
        Return (New BExXMLResolver(contextdir))
      End Get
    End Property
    Public Shared ReadOnly Property theResolver(iArgs As System.Xml.Xsl.XsltArgumentList) As System.Xml.XmlResolver
      Get
        Return (New BExXMLResolver(iArgs))
      End Get
    End Property

    Public Shared ReadOnly Property theXMLImplementation() As System.Xml.XmlImplementation
      Get
        ' Created on first use and then shared.
        If oTheImp Is Nothing Then
          oTheImp = New System.Xml.XmlImplementation
        End If
        Return oTheImp
      End Get
    End Property


#End Region

#Region "File and path services"
    Friend Shared Function GetScratchKey(Optional ByVal extension As String = ".html") As String
      keyscratchno = keyscratchno + 1
      ' "{0:####}" adds no leading zeros, so counter value 3 gives "scratch/scratch3".
      Return "scratch/scratch" & String.Format("{0:####}", keyscratchno)
    End Function
    Private Shared Function GetSessionKey(Optional ByVal extension As String = ".html") As String
      keysessionno = keysessionno + 1
      ' Counter value 3 with the default extension gives "scratch/session_3.html".
      Return "scratch/session_" & String.Format("{0:####}", keysessionno) & extension
    End Function
    Private Shared Function GetUniqueTraceDir() As String
      Return BExFileServices.GetUniqueTraceDir
    End Function
    Private Shared Function GetUniqueTraceDir(foldername As String) As String
      Return BExFileServices.GetUniqueTraceDir(foldername)
    End Function
    ''' <summary>
    ''' Thin wrappers that delegate key, trace-directory and path handling to BExFileServices.
    ''' </summary>
    Friend Shared Function GetTraceKey(Optional ByVal iRoot As String = "", Optional ByVal iExtension As String = ".html") As String
      Return BExFileServices.GetTraceKey(iRoot, iExtension)
    End Function
    Friend Shared Function GetTempKey(Optional ByVal iRoot As String = "", Optional ByVal iExtension As String = ".xhtml") As String
      Return BExFileServices.GetTempKey(iRoot, iExtension)
    End Function

    Private Shared Function ResolveFN(ByVal fKey As String) As String
      Return BExFileServices.ResolveFilename(fKey)
    End Function

    Friend Shared Sub SetRootDir(dir As String)
      ' Sets the root that BExFileServices uses when resolving keys to file names.
      BExFileServices.CurrentRootFN = dir
    End Sub


#End Region

  End Class

#End Region

End Namespace

#Region " HTML DOM Services"
Partial Public Class HTMLDOMServices


#Region " accessing attributes of objects in the DOM tree safely"
  ''' <summary>
  ''' "noval" is the missing-attribute sentinel and returns iDefault, so an attribute whose text is
  ''' "noval" also gives iDefault. A value that cannot be parsed is traced and gives iDefault too;
  ''' "12" gives 12 and "abc" gives iDefault.
  ''' </summary>
  Public Shared Function GetAttributeSafeInt(ByVal iObj As Object, ByVal iAttrName As String, ByVal iDefault As Integer) As Integer
    Dim lstringvalue As String = GetAttributeSafeString(iObj, iAttrName, "noval")
    If lstringvalue = "noval" Then
      Return iDefault
    End If

    Dim lresult As Integer
    Try
      lresult = Integer.Parse(lstringvalue)
    Catch ex As Exception
      Call BExTrace.WriteException("DomGetAttrSafeInt" & iAttrName & " = " & lstringvalue, ex)
      lresult = iDefault
    End Try
    Return lresult

  End Function

#End Region

End Class
#End Region
