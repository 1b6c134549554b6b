' Keeps a text file such as mdd or sql as one plain string while reusing the XML document base, so
' it can sit wherever a BExXMLDoc is expected. Both constructors and both LoadNonXML overloads
' mark the type as NONXML. The string comes either directly or from a StringWriter's buffer, and
' ToString, ToIndentString and ToHTMLString all return it unchanged, so ToFile and ToFileFN write
' the same text whatever the indent flag.
Imports BExCommon.BExCommonServices
Imports BExCommon.BExFileServices
Imports System.IO

Namespace BExXMLServices

Public Class BExTextDoc
    Inherits BExXMLDoc
    Private oText As String
    '''<Summary>BExTextDoc joins XMLDoc Functionality with Functions for textual files such as mdd or sql.</Summary>
    Public Sub New()
        MyBase.DocType = BExXMLDoc.XMLDocType.NONXML
    End Sub


    Public Sub New(ByVal iStringWriter As StringWriter)
        MyBase.DocType = BExXMLDoc.XMLDocType.NONXML
        LoadNonXML(iStringWriter)
    End Sub

    ''' <summary>
    ''' Declared Shadows, not Overrides, so a caller holding a BExXMLDoc reference gets the base
    ''' version instead of this text.
    ''' </summary>
    Public Shadows Function ToString() As String
        Return oText
    End Function


    Public Shadows Function ToIndentString() As String
        Return oText
    End Function

    Public Shadows Overridable ReadOnly Property ToHTMLString() As String
        Get
            Return oText
        End Get
    End Property

    Private Property Text() As String
        Get
            Return Me.oText
        End Get
        Set(ByVal value As String)
            Me.oText = value
        End Set
    End Property

    Public Overloads Sub LoadNonXML(ByVal iString As String)
        Text = iString
        MyBase.DocType = BExXMLDoc.XMLDocType.NONXML
    End Sub

    Public Overloads Sub LoadNonXML(ByVal iStringWriter As StringWriter)
        iStringWriter.Flush()
        ' Takes everything written to the writer so far as the document text.
        Text = iStringWriter.GetStringBuilder.ToString
        ' In verbose trace mode, copies the loaded text to a fixed temp file for inspection.
        If BExTrace.TrcApp.TraceVerbose Then StringToFile("temp/testdirect.htm", Text)
        MyBase.DocType = BExXMLDoc.XMLDocType.NONXML
    End Sub
   
    ''' <summary>
    ''' ToIndentString and ToString return the same stored text, so the file content is identical
    ''' either way.
    ''' </summary>
    Public Overrides Sub ToFile(ByVal iFn As String, Optional ByVal iIndent As Boolean = True)
        If iIndent Then
            StringToFile(iFn, ToIndentString)
        Else
            StringToFile(iFn, ToString)
        End If
    End Sub

    ''' <summary>
    ''' Same as ToFile but passes a full path to StringToFileFN.
    ''' </summary>
    Public Overrides Sub ToFileFN(ByVal iFullfn As String, Optional ByVal iIndent As Boolean = True)
        If iIndent Then
            StringToFileFN(iFullfn, ToIndentString)
        Else
            StringToFileFN(iFullfn, ToString)
        End If
    End Sub

End Class 'BExTextDoc

End Namespace
