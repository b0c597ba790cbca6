' Command-line entry that converts one MIDI file to XML. With one argument, the output path is the
' input path with ".xml" appended. Two arguments give the input and output paths, and any other
' count prompts for the input path on the console.
Imports System.IO

Module Module1
    Public Sub Main(Args As String())
        Dim InPath As String
        Dim OutPath As String
        If Args.Length = 1 Then
            InPath = Args(0)
            OutPath = Args(0) & ".xml"
        ElseIf Args.Length = 2 Then
            InPath = Args(0)
            OutPath = Args(1)
        Else
            Console.Write("Input Path: ")
            InPath = Console.ReadLine.Trim
            OutPath = InPath & ".xml"
        End If
        Console.WriteLine()

        Dim MidiData As MIDI = MIDI.FromStream(New FileStream(InPath, FileMode.Open, FileAccess.Read))

        Dim Writer As New FileStream(OutPath, FileMode.Create)
        XMLConverter.ToXML(MidiData, "MIDI", Writer)
        Writer.Close()
    End Sub
End Module
