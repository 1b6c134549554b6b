Namespace Global.BExCommon.BExCommonServices

    Public Class BExTypeConversions

        ''' <summary>"X" and "true", in any case, are True; anything else is False.</summary>
        Public Shared Function StringToBool(ByVal iStr As String) As Boolean
            Return String.Equals(iStr, "X", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(iStr, "true", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
