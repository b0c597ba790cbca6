' SMPTE offset meta event holding the five bytes of a 0x54 event, each written as an XML
' attribute.
Imports System.Xml.Serialization

Public Class SMPTEOffset
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Hours As Byte
    <XmlAttribute>
    Public Property Minutes As Byte
    <XmlAttribute>
    Public Property Seconds As Byte
    <XmlAttribute>
    Public Property Frames As Byte
    <XmlAttribute>
    Public Property SubFrames As Byte
End Class
