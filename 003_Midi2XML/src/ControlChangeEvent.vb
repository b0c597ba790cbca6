Imports System.Xml.Serialization

''' <summary>
''' Status &amp;HBn.
''' </summary>
Public Class ControlChangeEvent
    Inherits ChannelEvent
    ''' <summary>
    ''' Control is the controller number; Value is its new setting, each 0 to 127.
    ''' </summary>
    <XmlAttribute>
    Public Property Control As Byte
    <XmlAttribute>
    Public Property Value As Byte
End Class
