Namespace Global.BExCommon.BExLogServices

    ''' <summary>
    ''' Trace output of the library onto System.Diagnostics.Trace. The switch level comes from the
    ''' application's configuration under the name BExTrcApp; it is off when not configured.
    ''' </summary>
    Public Class BExTrace

        Public Shared ReadOnly TrcApp As New TraceSwitch("BExTrcApp", "Application trace")

        Public Shared Sub Write(ByVal iText As String)
            Trace.Write(iText)
        End Sub

        Public Shared Sub WriteLine(ByVal ParamArray iTexts() As String)
            Trace.WriteLine(String.Join(" ", iTexts))
        End Sub

        ''' <summary>Written only when TrcApp is at iLevel.</summary>
        Public Shared Sub WriteLine(ByVal iLevel As TraceLevel, ByVal iText As String)
            Trace.WriteLineIf(TrcApp.Level >= iLevel, iText)
        End Sub

        Public Shared Sub WriteException(ByVal iText As String, ByVal iEx As Exception)
            Trace.WriteLine(iText & " " & iEx.ToString)
        End Sub

        Public Shared Sub WriteExceptionFATAL(ByVal iText As String, ByVal iEx As Exception)
            Trace.WriteLine("FATAL: " & iText & " " & iEx.ToString)
        End Sub

        ''' <summary>The text with numbered lines, written only when TrcApp is at iLevel.</summary>
        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            Dim lLines() As String = iText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            For i As Integer = 0 To lLines.Length - 1
                lLines(i) = (i + 1).ToString & ": " & lLines(i)
            Next
            WriteLine(iLevel, String.Join(vbNewLine, lLines))
        End Sub

    End Class

End Namespace
