Namespace BExXMLServices

    ''' <summary>The exception through which load and transform errors reach the caller.</summary>
    Public Class BExXMLServiceException
        Inherits Exception

        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub
    End Class

End Namespace
