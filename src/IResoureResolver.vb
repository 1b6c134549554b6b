Imports System.Xml


Namespace BExXMLServices
  ''' <summary>
  ''' Same shape as the ResolveUri and GetEntity members of System.Xml.XmlResolver. The comments on
  ''' each member describe that class's contract, in which the second member returns only streams.
  ''' </summary>
  Public Interface IResoureResolver
    ' Summary:
    '     When overridden in a derived class, resolves the absolute URI.
    '
    ' Parameters:
    '   ibaseURI:
    '     The base URI used to resolve the relative URI.
    '
    '   relativeUri:
    '     The relative URI to be resolved.
    '
    ' Returns:
    '     A System.Uri representing the absolute URI or null if the relative URI cannot
    '     be resolved.
    Function ResolveURI(ibaseURI As Uri, relativeUri As String) As Uri
    '
    ' Summary:
    '     When overridden in a derived class, maps a URI to an object containing the
    '     actual resource.
    '
    ' Parameters:
    '   iabsoluteURI:
    '     The URI returned from System.Xml.XmlResolver.ResolveUri(System.Uri,System.String).
    '
    '   irole:
    '     The current version does not use this parameter when resolving URIs. This is
    '     provided for future extensibility purposes. For example, this can be mapped
    '     to the xlink:role and used as an implementation specific argument in other scenarios.
    '
    '   iType:
    '     The type of object to return. The current version only returns System.IO.Stream
    '     objects.
    '
    ' Returns:
    '     A System.IO.Stream object or null if a type other than stream is specified.
    '
    ' Exceptions:
    '   System.NotSupportedException:
    '     The System.Xml.XmlResolver does not support the specified object type.
    '
    '   System.UriFormatException:
    '     Invalid URI format.
    '
    '   System.ArgumentNullException:
    '     The absoluteUri is null.
    Function GetEntity(iabsoluteURI As Uri, irole As String, iType As Type) As Object
  End Interface

End Namespace
