Imports System.Xml
Imports System.Xml.Xsl

Namespace BExXMLServices

    ''' <summary>
    ''' The parameters of a transform: XsltArgs is what the transforms are given, Keys holds the same
    ''' values keyed "namespace:name". FileNameDic maps a "temporary" name of a rule to its key.
    ''' </summary>
    Public Class BExXSLTArgumentList

        Private mXsltArgs As New XsltArgumentList
        Private mKeys As New Hashtable
        Private mFileNameDic As New Hashtable

        Public ReadOnly Property XsltArgs() As XsltArgumentList
            Get
                Return mXsltArgs
            End Get
        End Property

        Public ReadOnly Property Keys() As Hashtable
            Get
                Return mKeys
            End Get
        End Property

        Public ReadOnly Property FileNameDic() As Hashtable
            Get
                Return mFileNameDic
            End Get
        End Property

        Public Sub AddParam(ByVal iName As String, ByVal iValue As String)
            AddParam(iName, "", iValue)
        End Sub

        ''' <summary>A value already there under the same name and namespace is replaced.</summary>
        Public Sub AddParam(ByVal iName As String, ByVal iNamespace As String, ByVal iValue As String)
            mXsltArgs.RemoveParam(iName, iNamespace)
            mXsltArgs.AddParam(iName, iNamespace, iValue)
            mKeys(iNamespace & ":" & iName) = iValue
        End Sub

        Public Function HasParam(ByVal iName As String, ByVal iNamespace As String) As Boolean
            Return mKeys.ContainsKey(iNamespace & ":" & iName)
        End Function

        ''' <summary>Nothing when there is no such parameter.</summary>
        Public Function GetParam(ByVal iName As String, ByVal iNamespace As String) As String
            Return CStr(mKeys(iNamespace & ":" & iName))
        End Function

        ''' <summary>
        ''' A copy of the parameters that shares FileNameDic with this list, so that every command of
        ''' one rule maps the same temporary name to the same key.
        ''' </summary>
        Public Function GetCopy() As BExXSLTArgumentList
            Dim lCopy As New BExXSLTArgumentList
            For Each lde As DictionaryEntry In mKeys
                Dim lKey As String = CStr(lde.Key)
                Dim lSep As Integer = lKey.LastIndexOf(":")
                lCopy.AddParam(lKey.Substring(lSep + 1), lKey.Substring(0, lSep), CStr(lde.Value))
            Next
            lCopy.mFileNameDic = mFileNameDic
            Return lCopy
        End Function

        ''' <summary>Each parameter as a PARAMETER element with its name, namespace and value.</summary>
        Public Sub XMLSerialize(ByVal w As XmlWriter)
            For Each lde As DictionaryEntry In mKeys
                Dim lKey As String = CStr(lde.Key)
                Dim lSep As Integer = lKey.LastIndexOf(":")
                w.WriteStartElement("PARAMETER", BExXThree.BINamespaceURI)
                w.WriteAttributeString("name", lKey.Substring(lSep + 1))
                w.WriteAttributeString("namespace", lKey.Substring(0, lSep))
                w.WriteString(CStr(lde.Value))
                w.WriteEndElement()
            Next
        End Sub

    End Class

End Namespace
