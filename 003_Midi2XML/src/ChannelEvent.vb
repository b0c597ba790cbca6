Imports System.Xml.Serialization

''' <summary>
''' Status bytes &amp;H80 to &amp;HEF; Channel is the low nibble, 0 to 15.
''' </summary>
Public MustInherit Class ChannelEvent
    Inherits MidiEvent
    <XmlAttribute>
    Public Property Channel As Byte
End Class
