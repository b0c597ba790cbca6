' Raw payload of a 0x7F sequencer-specific meta event, kept unparsed.
Imports System.Xml.Serialization

Public Class SequencerSpecific
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Data As Byte()
End Class
