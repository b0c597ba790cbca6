Imports System.Xml.Serialization

''' <summary>
''' Meta event &amp;H02.
''' </summary>
Public Class CopyrightNotice
    Inherits MetaEvent
    <XmlAttribute>
    Public Property Text As String
End Class
