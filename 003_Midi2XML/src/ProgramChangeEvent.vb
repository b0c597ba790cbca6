Imports System.Xml.Serialization

''' <summary>
''' Status &amp;HCn.
''' </summary>
Public Class ProgramChangeEvent
    Inherits ChannelEvent
    <XmlAttribute>
    Public Property Program As Byte
End Class
