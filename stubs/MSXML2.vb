' Stand-in for the MSXML 4.0 components (MSXML2), which are not on this machine: a free-threaded
' DOM document, an XSLT template and its processor, with only the members that the library calls.
' The processor does the transform with System.Xml.Xsl and gives the result as a string.
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace MSXML2

    Public Class FreeThreadedDOMDocument30Class
        Friend ReadOnly Document As New XmlDocument

        Public Function loadXML(bstrXML As String) As Boolean
            ' Malformed text throws XmlException here, unlike MSXML, whose loadXML returns False
            ' and sets parseError.
            Document.LoadXml(bstrXML)
            Return True
        End Function
    End Class

    Public Class XSLTemplate30Class
        Private mTransform As XslCompiledTransform

        Public WriteOnly Property stylesheet As FreeThreadedDOMDocument30Class
            Set(value As FreeThreadedDOMDocument30Class)
                mTransform = New XslCompiledTransform
                mTransform.Load(value.Document, XsltSettings.TrustedXslt, New XmlUrlResolver)
            End Set
        End Property

        Public Function createProcessor() As IXSLProcessor
            Return New XSLProcessor(mTransform)
        End Function
    End Class

    Public Interface IXSLProcessor
        Sub addParameter(baseName As String, parameter As Object, Optional namespaceURI As String = "")
        Property input As Object
        Function Transform() As Boolean
        ReadOnly Property output As Object
    End Interface

    Friend Class XSLProcessor
        Implements IXSLProcessor

        Private ReadOnly mTransform As XslCompiledTransform
        Private ReadOnly mArgs As New XsltArgumentList
        Private mOutput As String

        Public Sub New(iTransform As XslCompiledTransform)
            mTransform = iTransform
        End Sub

        Public Sub addParameter(baseName As String, parameter As Object, Optional namespaceURI As String = "") Implements IXSLProcessor.addParameter
            mArgs.RemoveParam(baseName, namespaceURI)
            mArgs.AddParam(baseName, namespaceURI, parameter)
        End Sub

        Public Property input As Object Implements IXSLProcessor.input

        Public Function Transform() As Boolean Implements IXSLProcessor.Transform
            Dim lsw As New StringWriter
            mTransform.Transform(CType(input, FreeThreadedDOMDocument30Class).Document, mArgs, lsw)
            mOutput = lsw.ToString
            Return True
        End Function

        Public ReadOnly Property output As Object Implements IXSLProcessor.output
            Get
                Return mOutput
            End Get
        End Property
    End Class

End Namespace
