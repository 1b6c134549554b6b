' The library keeps its root folder and document cache in shared state, so the tests run one at a
' time, each on a fresh root folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class RootedTest

    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "bextest_" & Guid.NewGuid.ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Root)
        BExCommon.BExFileServices.CurrentRootFN = Root
    End Sub

    ''' <summary>Writes a file under the root and returns its key.</summary>
    Protected Function Put(ByVal iKey As String, ByVal iText As String) As String
        BExCommon.BExFileServices.StringToFile(iKey, iText)
        Return iKey
    End Function

    Protected Const CopyXsl As String = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template match='@*|node()'><xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy></xsl:template>"

    ''' <summary>A stylesheet of the identity copy and the templates given.</summary>
    Protected Function Xsl(ByVal iTemplates As String) As BExXMLDoc
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(CopyXsl & iTemplates & "</xsl:stylesheet>")
        Return lDoc
    End Function

End Class
