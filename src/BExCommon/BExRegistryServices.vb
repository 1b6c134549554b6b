Imports Microsoft.Win32

Namespace Global.BExCommon

    Public Class BExRegistryServices

        ''' <summary>
        ''' A Boolean value under the current user's registry key for iSection; iDefault when it is
        ''' missing or not a Boolean.
        ''' </summary>
        Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
            Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(iSection)
                Dim lResult As Boolean
                If lKey IsNot Nothing AndAlso Boolean.TryParse(CStr(lKey.GetValue(iName, "")), lResult) Then Return lResult
            End Using
            Return iDefault
        End Function

    End Class

End Namespace
