Imports System.IO

Namespace Global.BExCommon

    ''' <summary>
    ''' File services on keys: a key is a file name relative to CurrentRootFN, a rooted name stays
    ''' as it is. Temporary, scratch and trace keys get a new unique name on each call.
    ''' </summary>
    Public Class BExFileServices

        Private Shared mRootFN As String
        Private Shared mLastUniqueTraceDir As String = ""
        Private Shared mKeyNo As Integer = 0
        ' Keeps the names of one run apart from those an earlier run left on disk.
        Private Shared ReadOnly mRunStamp As String = DateTime.Now.ToString("yyyyMMddHHmmss")

        ''' <summary>The root folder of all keys; the current directory until it is set.</summary>
        Public Shared Property CurrentRootFN() As String
            Get
                If mRootFN Is Nothing Then Return Directory.GetCurrentDirectory
                Return mRootFN
            End Get
            Set(ByVal Value As String)
                mRootFN = Value
            End Set
        End Property

        Public Shared Function ResolveFilename(ByVal iKey As String) As String
            If Path.IsPathRooted(iKey) Then Return iKey
            Return Path.Combine(CurrentRootFN, iKey)
        End Function

        Public Shared Function ResolveFilenameAsURL(ByVal iKey As String) As String
            Return "file://" & ResolveFilename(iKey)
        End Function

        ''' <summary>The folder part with its trailing separator: "rules/r.rul" gives "rules/", "r.rul" gives "".</summary>
        Public Shared Function ExtractPath(ByVal iFn As String) As String
            Return iFn.Substring(0, iFn.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1)
        End Function

        Public Shared Sub CreatePathFull(ByVal iPath As String)
            If iPath <> "" Then Directory.CreateDirectory(iPath)
        End Sub

        Public Shared Sub StringToFile(ByVal iKey As String, ByVal iText As String)
            StringToFileFN(ResolveFilename(iKey), iText)
        End Sub

        Public Shared Sub StringToFileFN(ByVal iFullFn As String, ByVal iText As String)
            CreatePathFull(ExtractPath(iFullFn))
            File.WriteAllText(iFullFn, iText)
        End Sub

        Public Shared Function GetTextReader(ByVal iKey As String) As TextReader
            Dim lFn As String = ResolveFilename(iKey)
            If Not File.Exists(lFn) Then Throw New FileNotFoundException("File not found: " & lFn, lFn)
            Return New StreamReader(lFn)
        End Function

        ''' <summary>
        ''' Would fetch a fresh copy of the file from where it came from before a failed load is
        ''' retried. Files are read from disk only and there is no other copy, so nothing is fetched
        ''' and the answer is False.
        ''' </summary>
        Public Shared Function ForceReloadFile(ByVal iKey As String) As Boolean
            Return ForceReloadFileFN(ResolveFilename(iKey))
        End Function

        Public Shared Function ForceReloadFileFN(ByVal iFullFn As String) As Boolean
            Return False
        End Function

        Private Shared Function NextUniqueName() As String
            Return mRunStamp & "_" & Threading.Interlocked.Increment(mKeyNo)
        End Function

        Public Shared Function GetTempKey(ByVal iRoot As String, ByVal iExtension As String) As String
            Return iRoot & "temp/temp_" & NextUniqueName() & iExtension
        End Function

        Public Shared Function GetTempFileName() As String
            Return GetTempKey("", ".xml")
        End Function

        Public Shared Function GetScratchFilename(ByVal iExtension As String) As String
            Return "scratch/scratch_" & NextUniqueName() & iExtension
        End Function

        Public Shared Function GetTraceKey(ByVal iRoot As String, ByVal iExtension As String) As String
            Return iRoot & "trace_" & NextUniqueName() & iExtension
        End Function

        Public Shared Function GetUniqueTraceDir() As String
            Return GetUniqueTraceDir("")
        End Function

        ''' <summary>A new trace folder key, named after the file-name part of iName.</summary>
        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            mLastUniqueTraceDir = "trace/" & NextUniqueName() & "_" & Path.GetFileName(iName) & "/"
            Return mLastUniqueTraceDir
        End Function

        Public Shared Function LastUniqueTraceDir() As String
            Return mLastUniqueTraceDir
        End Function

    End Class

End Namespace
