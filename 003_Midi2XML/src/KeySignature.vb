' Key signature meta event: a signed Key and a Scale byte, written as XML attributes.
Imports System.Xml.Serialization

Public Class KeySignature
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Key As SByte
    <XmlAttribute>
    Public Property Scale As Byte
End Class
