Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl

Namespace BExXMLServices

    ''' <summary>
    ''' Resolves xsl:include, xsl:import and document() of the transforms. "bwcontexturi://x" is the
    ''' key contextdir &amp; x and "bwrooturi://x" the key x. A key cached in BExXThree.XMLDocs reads
    ''' that document, a relative name without a base URI lies under contextdir, and anything else
    ''' resolves as usual. Keys become files through BExFileServices.ResolveFilename.
    ''' </summary>
    Public Class BExXMLResolver
        Inherits XmlUrlResolver
        Implements IResoureResolver

        Private Const cContextURI As String = "bwcontexturi://"
        Private Const cRootURI As String = "bwrooturi://"
        Private mContextDir As String
        ' The URIs handed out for cached documents, and their keys.
        Private mCachedKeys As New Hashtable

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(ByVal iContextDir As String)
            mContextDir = If(iContextDir, "")
        End Sub

        ''' <summary>contextdir comes from the CONTEXTDIR parameter.</summary>
        Public Sub New(ByVal iArgs As XsltArgumentList)
            Me.New(CStr(iArgs.GetParam("CONTEXTDIR", "")))
        End Sub

        Public Overrides Function ResolveUri(ByVal ibaseURI As Uri, ByVal relativeUri As String) As Uri Implements IResoureResolver.ResolveURI
            Dim lKey As String
            If relativeUri.StartsWith(cContextURI) Then
                lKey = mContextDir & relativeUri.Substring(cContextURI.Length)
            ElseIf relativeUri.StartsWith(cRootURI) Then
                lKey = relativeUri.Substring(cRootURI.Length)
            ElseIf BExXThree.XMLDocs.ContainsKey(relativeUri) Then
                lKey = relativeUri
            ElseIf (ibaseURI Is Nothing OrElse ibaseURI.OriginalString = "") AndAlso Not Path.IsPathRooted(relativeUri) _
                    AndAlso Not Uri.IsWellFormedUriString(relativeUri, UriKind.Absolute) Then
                lKey = mContextDir & relativeUri
            Else
                Return MyBase.ResolveUri(ibaseURI, relativeUri)
            End If
            Dim lUri As New Uri(BExFileServices.ResolveFilename(lKey))
            If BExXThree.XMLDocs.ContainsKey(lKey) Then mCachedKeys(lUri.AbsoluteUri) = lKey
            Return lUri
        End Function

        Public Overrides Function GetEntity(ByVal iabsoluteURI As Uri, ByVal irole As String, ByVal iType As Type) As Object Implements IResoureResolver.GetEntity
            If mCachedKeys.ContainsKey(iabsoluteURI.AbsoluteUri) Then
                Dim lDoc As BExXMLDoc = BExXThree.XMLDocs.ItemSafe(CStr(mCachedKeys(iabsoluteURI.AbsoluteUri)))
                Return New MemoryStream(Encoding.UTF8.GetBytes(lDoc.OuterXml))
            End If
            Return MyBase.GetEntity(iabsoluteURI, irole, iType)
        End Function

    End Class

End Namespace
