Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H07.
''' </summary>
Public Class CuePoint
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
