Imports System.Text

Namespace Global.BExCommon.BExStringServices

    Public Class EscapingServices

        ''' <summary>
        ''' "A" is the single byte 0x41, which gives "QQ==".
        ''' </summary>
        Public Shared Function encodeUTF8Base64(ByVal iStr As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(iStr))
        End Function

        ''' <summary>Throws FormatException on corrupt input.</summary>
        Public Shared Function decodeUTF8Base64(ByVal iStr As String) As String
            Return Encoding.UTF8.GetString(Convert.FromBase64String(iStr))
        End Function

        ''' <summary>The UTF-7 bytes of iStr as an ASCII string.</summary>
        Public Shared Function EncStringUTF7(ByVal iStr As String) As String
            ' UTF-7 bytes are all ASCII, so the string keeps every byte; "ä" becomes "+AOQ-".
            Return Encoding.ASCII.GetString(Encoding.UTF7.GetBytes(iStr))
        End Function

        Public Shared Function DecStringUTF7(ByVal iStr As String) As String
            ' Characters outside ASCII in iStr turn into "?" before decoding.
            Return Encoding.UTF7.GetString(Encoding.ASCII.GetBytes(iStr))
        End Function

    End Class

End Namespace
