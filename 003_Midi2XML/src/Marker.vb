Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H06.
''' </summary>
Public Class Marker
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
