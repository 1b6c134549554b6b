Partial Public Class HTMLDOMServices

  ''' <summary>
  ''' The element's attribute as a string, read late-bound through getAttribute; iDefault when the
  ''' attribute is missing, and iDefault, traced, on an exception.
  ''' </summary>
  Public Shared Function GetAttributeSafeString(ByVal iObj As Object, ByVal iAttrName As String, ByVal iDefault As String) As String
    Try
      Dim lValue As Object = iObj.getAttribute(iAttrName)
      If lValue Is Nothing OrElse IsDBNull(lValue) Then Return iDefault
      Return CStr(lValue)
    Catch ex As Exception
      Call BExTrace.WriteException("DomGetAttrSafeString" & iAttrName, ex)
      Return iDefault
    End Try
  End Function

End Class
