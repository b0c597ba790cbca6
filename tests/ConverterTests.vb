Imports System.IO
Imports Midi2XML
Imports Xunit

Public Class ConverterTests
    <Fact>
    Public Sub ConvertsAMidiFileToXmlInEachStartForm()
        ' Deltas precede each event: tempo &H07A120, which is 500000, text "hi", a system
        ' exclusive, note 60 on, off 96 ticks later, then end of track.
        Dim InPath = WriteTemp(Smf(96, Track(
            0, &HFF, &H51, 3, &H7, &HA1, &H20,
            0, &HFF, &H1, 2, AscW("h"c), AscW("i"c),
            0, &HF0, 2, &H7E, &HF7,
            0, &H90, 60, 100,
            96, &H80, 60, 64,
            0, &HFF, &H2F, 0)))

        ' Given only the input path, Main writes the XML beside it, at that path plus .xml.
        Module1.Main({InPath})
        Dim Xml = XDocument.Load(InPath & ".xml")
        Assert.Equal("utf-16", Xml.Declaration.Encoding)
        Dim Header = Xml.Root.Element("MThd")
        ' Format and track count come from Smf; the division of 96 has its top bit clear, so it
        ' counts ticks per beat rather than frames.
        Assert.Equal({"1", "1", "96", "False"}, {"Format", "TrackCount", "TimeDivision", "IsFPS"}.Select(Function(A) Header.Attribute(A).Value))
        Dim Events = Xml.Root.Element("MTrk").Elements().ToList()
        Assert.Equal({"Tempo", "TextEvent", "SystemExclusiveEvent", "NoteOnEvent", "NoteOffEvent", "EndOfTrack"}, Events.Select(Function(E) E.Name.LocalName))
        Assert.Equal("500000", Events(0).Attribute("MicrosecondsPerQuarterNote").Value)
        Assert.Equal("hi", Events(1).Attribute("Text").Value)
        ' The system exclusive data lists the bytes after its length in decimal, &H7E as 126 and
        ' &HF7 as 247.
        Assert.Equal("126 247", Events(2).Attribute("Data").Value)
        Assert.Equal({"0", "60", "64", "96"}, {"Channel", "Pitch", "Velocity", "TimeOffset"}.Select(Function(A) Events(4).Attribute(A).Value))

        Dim OutPath = Path.Combine(Path.GetDirectoryName(InPath), "out.xml")
        Module1.Main({InPath, OutPath})
        Assert.Equal(File.ReadAllBytes(InPath & ".xml"), File.ReadAllBytes(OutPath))

        ' Deleting the first output makes the third run prove it writes the file; with no
        ' arguments Main reads the path from standard input.
        File.Delete(InPath & ".xml")
        Dim StandardIn = Console.In
        Console.SetIn(New StringReader(InPath & vbLf))
        Try
            Module1.Main({})
        Finally
            Console.SetIn(StandardIn)
        End Try
        Assert.Equal(File.ReadAllBytes(OutPath), File.ReadAllBytes(InPath & ".xml"))
    End Sub

    Public Class Inner
        Public Property Size As Integer = 3
    End Class

    ''' <summary>
    ''' Name and Size become attributes, Child an element, and Missing, left as Nothing, is written
    ''' as nothing at all.
    ''' </summary>
    Public Class Outer
        Public Property Child As New Inner
        Public Property Name As String = "n"
        Public Property Missing As String
    End Class

    <Fact>
    Public Sub WritesAttributesBeforeChildElementsAndLeavesOutNothing()
        Dim Output As New MemoryStream()
        XMLConverter.ToXML(New Outer, "Outer", Output)
        Dim Xml = XDocument.Load(New MemoryStream(Output.ToArray()))
        Assert.Equal("<Outer Name=""n""><Child Size=""3"" /></Outer>", Xml.Root.ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub ReadsRunningStatusVariableLengthDeltasAsAbsoluteOffsets()
        ' Delta &H81 &H00 is 128 and carries no status byte, so &H90 is reused; &H83 &H60 is 3 ×
        ' 128 + 96 = 480, giving 608; &HFF &HFF &HFF &H7F is the largest four-byte quantity,
        ' &HFFFFFFF.
        Dim Events = Parse(Smf(96, Track(
            0, &H90, 60, 100,
            &H81, &H0, 60, 0,
            &H83, &H60, 62, 80,
            &HFF, &HFF, &HFF, &H7F, &HFF, &H2F, 0))).Track(0)

        Dim Second = Assert.IsType(Of NoteOnEvent)(Events(1))
        Assert.Equal({60, 0, 128}, {Second.Pitch, Second.Velocity, Second.TimeOffset})
        Dim Third = Assert.IsType(Of NoteOnEvent)(Events(2))
        Assert.Equal({62, 80, 608}, {Third.Pitch, Third.Velocity, Third.TimeOffset})
        Assert.Equal(608 + &HFFFFFFF, Events(3).TimeOffset)
    End Sub

    <Fact>
    Public Sub DecodesPitchBendKeySignatureAndSequenceNumber()
        ' Pitch bend sends the low seven bits first: &H00 &H40 is 0 + 64 × 128 = 8192 and &H7F
        ' &H7F is 127 + 127 × 128 = 16383; key byte &HFD reads as signed -3.
        Dim Events = Parse(Smf(96, Track(
            0, &HE1, &H0, &H40,
            0, &HE1, &H7F, &H7F,
            0, &HFF, &H59, 2, &HFD, 1,
            0, &HFF, &H0, 2, 0, 1,
            0, &HFF, &H2F, 0))).Track(0)

        Assert.Equal(CShort(8192), DirectCast(Events(0), PitchBendEvent).Value)
        Assert.Equal(1, DirectCast(Events(0), PitchBendEvent).Channel)
        Assert.Equal(CShort(16383), DirectCast(Events(1), PitchBendEvent).Value)
        Assert.Equal(CSByte(-3), DirectCast(Events(2), KeySignature).Key)
        Assert.Equal(1, DirectCast(Events(2), KeySignature).Scale)
        Assert.Equal(CUShort(1), DirectCast(Events(3), SequenceNumber).Value)
    End Sub

    <Fact>
    Public Sub NamesTheFilePositionOfEachFormatError()
        ' A tempo of length 2: its length byte follows 14 header bytes, 8 chunk bytes, the delta,
        ' FF and 51.
        Dim WrongLength = Assert.Throws(Of MidiFileFormatException)(Sub() Parse(Smf(96, Track(0, &HFF, &H51, 2, &H7, &HA1, 0, &HFF, &H2F, 0))))
        Assert.StartsWith("Position 25: Wrong length for tempo event", WrongLength.ToString())

        Dim NotATrack = Smf(96, Track(0, &HFF, &H2F, 0))
        ' Byte 17 is the last letter of the chunk ID, which starts after the 14 header bytes; the
        ' error names the chunk's start, 14.
        NotATrack(17) = AscW("x"c)
        Assert.Equal(14, Assert.Throws(Of MidiFileFormatException)(Sub() Parse(NotATrack)).Position)

        ' A byte after EndOfTrack: the chunk ends at 14 + 8 + 5.
        Dim AfterEnd = Assert.Throws(Of MidiFileFormatException)(Sub() Parse(Smf(96, Track(0, &HFF, &H2F, 0, 0))))
        Assert.Equal(27, AfterEnd.Position)
    End Sub
End Class
