' Stand-in for the HTML renderer's DOM element (mshtml.IHTMLElement), which is not on this machine:
' only the members that the library calls, and one plain element class that holds a tag name and
' its attributes.
Namespace mshtml

    Public Interface IHTMLElement
        Function getAttribute(strAttributeName As String, Optional lFlags As Integer = 0) As Object
        Sub setAttribute(strAttributeName As String, AttributeValue As Object, Optional lFlags As Integer = 1)
        Function removeAttribute(strAttributeName As String, Optional lFlags As Integer = 1) As Boolean
        ReadOnly Property outerHTML As String
    End Interface

    Public Class HTMLElement
        Implements IHTMLElement

        Private ReadOnly mTagName As String
        ' HTML attribute names are case-insensitive; the order of setting is kept for outerHTML.
        Private ReadOnly mAttributes As New Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        Public Sub New(tagName As String)
            mTagName = tagName
        End Sub

        ''' <summary>Nothing when the element has no such attribute.</summary>
        Public Function getAttribute(strAttributeName As String, Optional lFlags As Integer = 0) As Object Implements IHTMLElement.getAttribute
            Return mAttributes(strAttributeName)
        End Function

        Public Sub setAttribute(strAttributeName As String, AttributeValue As Object, Optional lFlags As Integer = 1) Implements IHTMLElement.setAttribute
            mAttributes(strAttributeName) = AttributeValue
        End Sub

        Public Function removeAttribute(strAttributeName As String, Optional lFlags As Integer = 1) As Boolean Implements IHTMLElement.removeAttribute
            If Not mAttributes.Contains(strAttributeName) Then Return False
            mAttributes.Remove(strAttributeName)
            Return True
        End Function

        Public ReadOnly Property outerHTML As String Implements IHTMLElement.outerHTML
            Get
                Dim lsb As New Text.StringBuilder("<" & mTagName)
                For Each lde As DictionaryEntry In mAttributes
                    lsb.Append(" " & CStr(lde.Key) & "=""" & Net.WebUtility.HtmlEncode(CStr(lde.Value)) & """")
                Next
                Return lsb.Append("></" & mTagName & ">").ToString
            End Get
        End Property
    End Class

End Namespace
