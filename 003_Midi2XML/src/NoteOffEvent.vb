Imports System.Xml.Serialization

''' <summary>
''' Status &amp;H8n.
''' </summary>
Public Class NoteOffEvent
    Inherits ChannelEvent
    ''' <summary>
    ''' Pitch is the key number; Velocity is the release speed, each 0 to 127.
    ''' </summary>
    <XmlAttribute>
    Public Property Pitch As Byte
    <XmlAttribute>
    Public Property Velocity As Byte
End Class
