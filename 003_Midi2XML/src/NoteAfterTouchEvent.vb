Imports System.Xml.Serialization

''' <summary>
''' Status &amp;HAn: the pressure on one held key.
''' </summary>
Public Class NoteAfterTouchEvent
    Inherits ChannelEvent
    <XmlAttribute>
    Public Property Pitch As Byte
    <XmlAttribute>
    Public Property Value As Byte
End Class
