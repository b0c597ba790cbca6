Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H20; the channel that the following meta events refer to.
''' </summary>
Public Class ChannelPrefix
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Channel As Byte
End Class
