Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H01.
''' </summary>
Public Class TextEvent
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
