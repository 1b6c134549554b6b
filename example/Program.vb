Imports com.sap.bi.et.common.BExXMLServices

' Runs a rule file on an input XML file and prints the result.
Module Program

    Function Main(ByVal iArgs() As String) As Integer
        If iArgs.Length < 2 Then
            Console.Error.WriteLine("usage: example.exe RULEFILE INPUT.xml")
            Return 1
        End If
        Dim lInput As New BExXMLDoc
        lInput.LoadFile(iArgs(1))
        Dim lResult As BExXMLDoc = lInput.TransformByRule(iArgs(0))
        If TypeOf lResult Is BExTextDoc Then
            Console.WriteLine(CType(lResult, BExTextDoc).ToString)
        Else
            Console.WriteLine(lResult.ToIndentString)
        End If
        Return 0
    End Function

End Module
