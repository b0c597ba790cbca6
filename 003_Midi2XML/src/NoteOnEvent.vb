Imports System.Xml.Serialization

''' <summary>
''' Status &amp;H9n; a Velocity of zero ends a note like a note-off.
''' </summary>
Public Class NoteOnEvent
    Inherits ChannelEvent
    <XmlAttribute>
    Public Property Pitch As Byte
    <XmlAttribute>
    Public Property Velocity As Byte
End Class
