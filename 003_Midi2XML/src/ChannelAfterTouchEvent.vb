Imports System.Xml.Serialization

''' <summary>
''' Status &amp;HDn: the pressure on the whole channel.
''' </summary>
Public Class ChannelAfterTouchEvent
    Inherits ChannelEvent
    <XmlAttribute>
    Public Property Value As Byte
End Class
