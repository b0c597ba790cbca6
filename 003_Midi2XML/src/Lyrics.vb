Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H05.
''' </summary>
Public Class Lyrics
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
