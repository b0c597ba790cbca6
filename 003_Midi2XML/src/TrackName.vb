Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H03.
''' </summary>
Public Class TrackName
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
