' Time signature meta event holding its four bytes exactly as read, each emitted as an XML
' attribute.
Imports System.Xml.Serialization

Public Class TimeSignature
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Numerator As Byte
    <XmlAttribute>
    Public Property Denominator As Byte
    <XmlAttribute>
    Public Property Metronome As Byte
    <XmlAttribute>
    Public Property NumberOf32ndNotes As Byte
End Class
