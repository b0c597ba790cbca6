Imports System.Xml.Serialization

''' <summary>
''' Status &amp;HEn; Value holds 14 bits, 0 to 16383, with 8192 the centre.
''' </summary>
Public Class PitchBendEvent
    Inherits ChannelEvent
    <XmlAttribute>
    Public Property Value As Short
End Class
