' Parses a Standard MIDI File from a stream into an object tree and writes that tree out as XML.
' MIDI.FromStream reads the MThd header chunk, then as many MTrk chunks as the header's track
' count. Each MTrk buffers its whole chunk and calls MidiEvent.FromStream until an end-of-track
' meta event appears, passing the running-status byte from call to call. Event times arrive as
' deltas and become running totals once the track is read. Malformed input raises
' MidiFileFormatException with a byte offset into the file, and ConvertToXML later walks the
' header and tracks to emit one element per event.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class MIDI
    Implements IXMLConvertible
    Public Const MicroSecondsPerMinute As Long = 60 * 1000 * 1000

    Public Property Header As MThd
    Public Property Track As MTrk()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads in order from the current stream position: the header first, then the tracks in file
    ''' order, so bytes after the last counted track are never read. A track count of 0 gives ReDim
    ''' Track(-1), which is an empty array, and the loop does not run.
    ''' </summary>
    Public Shared Function FromStream(S As Stream) As MIDI
        Dim Input As New BigEndianBinaryReader(S)

        Dim M As New MIDI
        M.Header = MThd.FromStream(Input)

        ReDim M.Track(M.Header.TrackCount - 1)
        For i = 0 To M.Header.TrackCount - 1
            M.Track(i) = MTrk.FromStream(Input)
        Next

        Input.Close()

        Return M
    End Function

    ''' <summary>
    ''' Writes a MIDI element holding the header as MThd and one MTrk element per track. Each
    ''' event's element is named after its runtime class, so renaming an event class changes the XML
    ''' output.
    ''' </summary>
    Public Sub ConvertToXML(Writer As System.Xml.XmlWriter) Implements IXMLConvertible.ConvertToXML
        Writer.WriteStartElement("MIDI")

        XMLConverter.ToXML(Header, "MThd", Writer)

        For Each x As MTrk In Track
            Writer.WriteStartElement("MTrk")
            For Each E As MidiEvent In x
                XMLConverter.ToXML(E, E.GetType.Name, Writer)
            Next
            Writer.WriteEndElement()
        Next

        Writer.WriteEndElement()
    End Sub
End Class

''' <summary>
''' Base of every parsed event. TimeOffset holds the delta time while an event is parsed and the
''' absolute tick count once MTrk.FromStream has summed the deltas.
''' </summary>
Public MustInherit Class MidiEvent
    <XmlAttribute>
    Public Property TimeOffset As Integer

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Decodes one event in this order: variable-length delta, status byte (or running status),
    ''' then a body chosen by the status. ExceptionOffsetPosition is the file offset where the track
    ''' buffer starts; it is added to buffer positions so error messages point into the file.
    ''' PreviousStatusByte is read for running status and updated by channel events.
    ''' </summary>
    Public Shared Function FromStream(Input As BigEndianBinaryReader, ExceptionOffsetPosition As Long, ByRef PreviousStatusByte As Byte) As MidiEvent
        Dim DeltaTime As Integer = Input.ReadVariableLengthInt

        Dim Status As Byte
        ' A first byte below 0x80 is a data byte, so the status was left out and the previous
        ' channel status is reused without consuming anything. For example, after 0x90 3C 64, the
        ' bytes 3E 64 decode as another NoteOn. Before any channel event the carried status is 0.
        If (Input.PeekByte And &HF0) < &H80 Then
            Status = PreviousStatusByte
        Else
            Status = Input.ReadByte
        End If

        Dim result As MidiEvent

        ' Statuses 0x80 to 0xEF are channel events: the high nibble picks the type and the low
        ' nibble is the channel 0 to 15, so 0x93 is NoteOn on channel 3.
        If Not (Status And &HF0) = &HF0 Then
            Dim Channel As Byte = Status And &HF
            Dim Data1 As Byte
            Dim Data2 As Byte

            Select Case Status And &HF0
                Case &H80 'NoteOff
                    Dim E As New NoteOffEvent
                    E.Channel = Channel
                    E.Pitch = Input.ReadByte
                    E.Velocity = Input.ReadByte
                    result = E
                Case &H90 'NoteOn
                    Dim E As New NoteOnEvent
                    E.Channel = Channel
                    E.Pitch = Input.ReadByte
                    E.Velocity = Input.ReadByte
                    result = E
                Case &HA0 'NoteAfterTouch
                    Dim E As New NoteAfterTouchEvent
                    E.Channel = Channel
                    E.Pitch = Input.ReadByte
                    E.Value = Input.ReadByte
                    result = E
                Case &HB0 'ControlChange
                    Dim E As New ControlChangeEvent
                    E.Channel = Channel
                    E.Control = Input.ReadByte
                    E.Value = Input.ReadByte
                    result = E
                Case &HC0 'ProgramChange
                    Dim E As New ProgramChangeEvent
                    E.Channel = Channel
                    E.Program = Input.ReadByte
                    result = E
                Case &HD0 'ChannelAfterTouch
                    Dim E As New ChannelAfterTouchEvent
                    E.Channel = Channel
                    E.Value = Input.ReadByte
                    result = E
                Case &HE0 'PitchBend
                    Data1 = Input.ReadByte
                    Data2 = Input.ReadByte

                    Dim E As New PitchBendEvent
                    E.Channel = Channel
                    ' The two 7-bit data bytes, least significant first, form a 14-bit value from
                    ' 0 to 16383. For example, Data1 0x00 and Data2 0x40 give 0x40 << 7 = 8192.
                    E.Value = (CShort(Data2 And &H7F) << 7) Or (Data1 And &H7F)
                    result = E
                Case Else
                    ' Reached only through running status with no earlier channel event, because
                    ' any status byte actually read is at least 0x80.
                    Throw New MidiFileFormatException(Input.Position + ExceptionOffsetPosition - 1, "Unknown Event Type 0x" & Status.ToString("X2"))
            End Select
        ElseIf Status = &HFF Then
            Dim MetaEventType As Byte = Input.ReadByte
            Dim MetaEventDataLen As Integer
            ' Taken before the length is read, so length errors report the file offset of the
            ' length field.
            Dim MetaEventDataOffset As Long = Input.Position + ExceptionOffsetPosition
            MetaEventDataLen = Input.ReadVariableLengthInt()

            ' Fixed-size types check the declared length before reading exactly their own byte
            ' count. A mismatch throws instead of leaving the following events misaligned.
            ' Variable-size types read exactly the declared length.
            Select Case MetaEventType
                Case &H0 'SequenceNumber
                    If MetaEventDataLen <> 2 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for sequence number event")
                    Dim B0 As Byte = Input.ReadByte()
                    Dim B1 As Byte = Input.ReadByte()
                    Dim E As New SequenceNumber
                    ' Big-endian 16-bit value: B0 0x01 and B1 0x02 give 0x0102 = 258.
                    E.Value = (CUShort(B0) << 8) Or B1
                    result = E
                Case &H1 'Text
                    Dim E As New TextEvent
                    ' Text meta types 0x01 to 0x07 decode their bytes with Encoding.Default, so
                    ' how non-ASCII bytes come out depends on the runtime and the machine.
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H2 'Copyright
                    Dim E As New CopyrightNotice
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H3 'TrackName
                    Dim E As New TrackName
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H4 'InstrumentName
                    Dim E As New InstrumentName
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H5 'Lyrics
                    Dim E As New Lyrics
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H6 'Marker
                    Dim E As New Marker
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H7 'CuePoint
                    Dim E As New CuePoint
                    E.Text = Encoding.Default.GetString(Input.ReadBytes(MetaEventDataLen))
                    result = E
                Case &H20 'ChannelPrefix
                    If MetaEventDataLen <> 1 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for channel prefix event")
                    Dim E As New ChannelPrefix
                    E.Channel = Input.ReadByte
                    result = E
                Case &H2F 'EndOfTrack
                    If MetaEventDataLen <> 0 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for end of track event")
                    result = New EndOfTrack
                Case &H51 'Tempo
                    If MetaEventDataLen <> 3 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for tempo event")
                    Dim E As New Tempo
                    ' The length check ensures that exactly the three bytes ReadInt24 consumes are
                    ' present.
                    E.MicrosecondsPerQuarterNote = Input.ReadInt24()
                    result = E
                Case &H54 'SMPTEOffset
                    If MetaEventDataLen <> 5 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for SMPTE offset event")
                    Dim E As New SMPTEOffset
                    E.Hours = Input.ReadByte
                    E.Minutes = Input.ReadByte
                    E.Seconds = Input.ReadByte
                    E.Frames = Input.ReadByte
                    E.SubFrames = Input.ReadByte
                    result = E
                Case &H58 'TimeSignature
                    If MetaEventDataLen <> 4 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for time signature event")
                    Dim E As New TimeSignature
                    E.Numerator = Input.ReadByte
                    E.Denominator = Input.ReadByte
                    E.Metronome = Input.ReadByte
                    E.NumberOf32ndNotes = Input.ReadByte
                    result = E
                Case &H59 'KeySignature
                    If MetaEventDataLen <> 2 Then Throw New MidiFileFormatException(MetaEventDataOffset, "Wrong length for key signature event")
                    Dim Key As Integer = Input.ReadByte
                    ' The byte is treated as signed: values 0x80 and above are shifted down by
                    ' 256, so 0xFD becomes 253 - 256 = -3 while 0x02 stays 2. Without this, values
                    ' above 127 would overflow the SByte property.
                    If Key >= &H80 Then Key = Key - &H100
                    Dim E As New KeySignature
                    E.Key = Key
                    E.Scale = Input.ReadByte
                    result = E
                Case &H7F 'SequencerSpecific
                    Dim E As New SequencerSpecific
                    E.Data = Input.ReadBytes(MetaEventDataLen)
                    result = E
                ' Unrecognized meta types keep their type byte and raw payload, so the data still
                ' reaches the XML.
                Case Else 'Unknown
                    Dim E As New UnknownMetaEvent
                    E.MetaEventType = MetaEventType
                    E.Data = Input.ReadBytes(MetaEventDataLen)
                    result = E
            End Select
        ElseIf Status = &HF0 Or Status = &HF7 Then
            Dim PacketLen As Integer = Input.ReadVariableLengthInt()
            Dim E As New SystemExclusiveEvent
            E.IsTypeF7 = (Status = &HF7)
            E.Data = Input.ReadBytes(PacketLen)
            result = E
        Else
            ' The remaining system statuses are not handled. Minus 1 makes the reported offset
            ' point at the status byte just read.
            Throw New MidiFileFormatException(Input.Position + ExceptionOffsetPosition - 1, "Unknown Event Type 0x" & Status.ToString("X2"))
        End If

        ' Still a delta here; MTrk.FromStream turns it into an absolute time.
        result.TimeOffset = DeltaTime
        ' Only channel events become the running status; meta and sysex events leave it as it was.
        If Status < &HF0 Then PreviousStatusByte = Status

        Return result
    End Function
End Class

''' <summary>
''' Carries the file byte offset where parsing failed. ToString puts the position and description
''' ahead of the usual exception text.
''' </summary>
Public Class MidiFileFormatException
    Inherits Exception
    Public Property Position As Long
    Public Property Description As String
    Public Sub New(_Position As Long, _Description As String)
        MyBase.New(_Description)
        Position = _Position
        Description = _Description
    End Sub

    Public Overrides Function ToString() As String
        Return "Position " & Position.ToString & ": " & Description & vbCrLf & MyBase.ToString
    End Function
End Class

''' <summary>
''' Header chunk: the ID "MThd", a length that must be 6, then format, track count and time
''' division, all read big-endian.
''' </summary>
Public Class MThd
    Public Property Format As Short
    Public Property TrackCount As UShort
    Public Property TimeDivision As Short
    Public Property IsFPS As Boolean

    Private Sub New()
    End Sub

    Public Shared Function FromStream(InputReader As BigEndianBinaryReader) As MThd
        ' Both checks report the offset of the four bytes just read.
        If InputReader.Read4CharString <> "MThd" Then Throw New MidiFileFormatException(InputReader.Position - 4, "Not a midi file.")
        If InputReader.ReadInt32 <> 6 Then Throw New MidiFileFormatException(InputReader.Position - 4, "Wrong header size.")

        Dim m As New MThd
        With m
            .Format = InputReader.ReadInt16()
            .TrackCount = InputReader.ReadUInt16()

            ' The top bit of the division selects frame-based timing and the other 15 bits become
            ' TimeDivision. For example, 0x0060 gives 96 with IsFPS False, while a value with bit
            ' 15 set gives IsFPS True plus its low 15 bits.
            Dim Division As Short = InputReader.ReadInt16
            .TimeDivision = Division And Short.MaxValue
            .IsFPS = (Division And &H8000) <> 0
        End With

        Return m
    End Function
End Class

''' <summary>
''' One track's events in file order. The class is itself the list, which is why MIDI.ConvertToXML
''' can loop over an MTrk directly.
''' </summary>
Public Class MTrk
    Inherits List(Of MidiEvent)

    Private Sub New()
    End Sub

    Public Shared Function FromStream(InputReader As BigEndianBinaryReader) As MTrk
        Dim ChunkID As String = InputReader.Read4CharString()
        If ChunkID <> "MTrk" Then Throw New MidiFileFormatException(InputReader.Position - 4, "Unexpected chunk ID """ & ChunkID & """")

        Dim Result As New MTrk

        Dim TrackDataChunkLen As Integer = InputReader.ReadInt32
        ' Position after the 4-byte length field, where the buffered track data starts.
        Dim StartPosition As Long = InputReader.Position
        ' The whole chunk is read at once and parsed from its own memory stream, so event parsing
        ' cannot run past the declared length into the next chunk.
        Dim TrackDataBuffer As Byte() = InputReader.ReadBytes(TrackDataChunkLen)
        Dim TrackDataReader As New BigEndianBinaryReader(New MemoryStream(TrackDataBuffer))

        ' Running status starts at 0 for every track and does not carry across chunks.
        Dim PreviousStatusByte As Byte = 0
        Do
            Result.Add(MidiEvent.FromStream(TrackDataReader, StartPosition, PreviousStatusByte))
        Loop While Not TypeOf Result(Result.Count - 1) Is EndOfTrack

        ' Turns deltas into running totals in place: deltas 0, 96, 48 become 0, 96, 144. The first
        ' event's value is already absolute.
        For i = 1 To Result.Count - 1
            Result(i).TimeOffset += Result(i - 1).TimeOffset
        Next

        ' Bytes left after EndOfTrack mean the end marker came early. The reported position is the
        ' file offset just past the chunk.
        If Not TrackDataReader.EndOfStream Then Throw New MidiFileFormatException(InputReader.Position, "Unexpected end-of-track event")

        Return Result
    End Function
End Class
