Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H51; three bytes, most significant first.
''' </summary>
Public Class Tempo
    Inherits MetaEvent
    <XmlAttribute>
    Public Property MicrosecondsPerQuarterNote As Integer
End Class
