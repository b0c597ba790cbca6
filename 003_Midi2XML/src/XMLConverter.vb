Imports System.IO
Imports System.Xml

''' <summary>
''' Represents an object that can converts itself to XML.
''' </summary>
Public Interface IXMLConvertible
    ''' <summary>
    ''' Can output the entire object model to an XML file.
    ''' </summary>
    ''' <param name="Writer">An XMlWriter that can be used to output the data.</param>
    Sub ConvertToXML(ByVal Writer As XmlWriter)
End Interface

Module XMLConverter

    ''' <summary>
    ''' Converts the given object to XML and writes it to the
    ''' governed stream. An object can convert itself to XML
    ''' by implementing the <see cref="IXMLConvertible"/> interface.
    ''' </summary>
    ''' <param name="o">The object to convert</param>
    ''' <param name="RootName">The root name of the XML node represnting the object.</param>
    ''' <param name="OutputStream">The stream to write the generated XML to.</param>
    Public Sub ToXML(ByVal o As Object, ByVal RootName As String, ByVal OutputStream As Stream)
        'convert the primitive stream to an XML writer
        Dim xmlsets As New XmlWriterSettings
        With xmlsets
            .Indent = True
            .IndentChars = ("    ")
            ' UTF-16, so the XML declaration states encoding="utf-16".
            .Encoding = System.Text.Encoding.Unicode
        End With
        Dim writer As XmlWriter = XmlWriter.Create(OutputStream, xmlsets)

        'convert object to XML
        ToXML(o, RootName, writer)

        ' Close flushes buffered output. The default settings leave OutputStream open for the
        ' caller.
        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes the given object as XML to the given writer.
    ''' </summary>
    ''' <param name="o">The object to convert</param>
    ''' <param name="ElementName">The name of the XML node representing the object.</param>
    ''' <param name="Writer">The writer to write the generated XML to.</param>
    Public Sub ToXML(ByVal o As Object, ByVal ElementName As String, ByVal Writer As XmlWriter)
        ' A property that holds Nothing is left out.
        If o Is Nothing Then Exit Sub
        'if the given object is a custome object that implements XMLConvertible
        If TypeOf o Is IXMLConvertible Then
            ' The object writes its own element, so ElementName is not used here.
            DirectCast(o, IXMLConvertible).ConvertToXML(Writer)
            'for simple value types
        ElseIf o.GetType.IsPrimitive Or TypeOf o Is String Then
            ' This writes onto the element the caller has open, so a simple value needs an
            ' enclosing element.
            Writer.WriteAttributeString(ElementName, o.ToString)

            'In case of arrays of primitive types
        ElseIf o.GetType.IsArray Then
            Dim t As Type = o.GetType().GetElementType
            If t.IsPrimitive Then
                Dim a As Array = DirectCast(o, Array)
                Dim s As New List(Of String)(a.Length)

                For Each v As Object In a
                    s.Add(v.ToString)
                Next

                ' For example, an Integer array {1, 2, 3} becomes "1 2 3".
                Writer.WriteAttributeString(ElementName, String.Join(" ", s))
            End If

            'for all other object proerties
        Else
            Writer.WriteStartElement(ElementName)

            ' Primitive properties go first, then String and array properties, because they become
            ' attributes, and XmlWriter accepts attributes only before any child content is
            ' written. NonPublic is included, so private properties are written too.
            For Each SingleField In o.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic).Where(Function(p) p.PropertyType.IsPrimitive)
                ToXML(SingleField.GetValue(o, Nothing), SingleField.Name, Writer)
            Next

            For Each SingleField In o.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic).Where(Function(p) Not p.PropertyType.IsPrimitive).OrderBy(Function(p) Not (p.PropertyType Is GetType(String) OrElse p.PropertyType.IsArray))
                ToXML(SingleField.GetValue(o, Nothing), SingleField.Name, Writer)
            Next

            Writer.WriteEndElement()
        End If
    End Sub
End Module
