' System-exclusive packet bytes, plus whether the status was 0xF7 rather than 0xF0.
Imports System.Xml.Serialization

Public Class SystemExclusiveEvent
    Inherits MidiEvent
    <XmlAttribute>
    Public Property IsTypeF7 As Boolean
    <XmlAttribute>
    Public Property Data As Byte()
End Class
