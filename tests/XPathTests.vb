Public Class XPathTests

    <Fact>
    Public Sub J16_EvalXPATH_FillsParametersAndWorksOutBrackets()
        Dim lArgs As New Hashtable From {{"@(row)", "3"}}
        Assert.Equal("x/item[4]/y[@n='a'][3]", BExXMLShared.EvalXPATH("x/item[@(row)+1]/y[@n='a'][2*2-1]", lArgs))
        Assert.Equal("item[-5]", BExXMLShared.EvalXPATH("item[1-3*2]", Nothing))
        Assert.Equal("item[8]", BExXMLShared.EvalXPATH("item[2*(3+1)]", Nothing))
        Assert.Equal("item[3]", BExXMLShared.EvalXPATH("item[5-3+1]", Nothing))
        Assert.Equal("item[-4]", BExXMLShared.EvalXPATH("item[1-2-3]", Nothing))
    End Sub

End Class
