Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H00; two bytes, most significant first.
''' </summary>
Public Class SequenceNumber
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Value As UShort
End Class
