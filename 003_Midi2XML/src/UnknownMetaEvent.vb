' Meta event of an unrecognized type, kept as its type byte plus raw data.
Imports System.Xml.Serialization

Public Class UnknownMetaEvent
    Inherits MetaEvent
    <XmlAttribute>
    Public Property MetaEventType As Byte
    <XmlAttribute>
    Public Property Data As Byte()
End Class
