Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H04.
''' </summary>
Public Class InstrumentName
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
