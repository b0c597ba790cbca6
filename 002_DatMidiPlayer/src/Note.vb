' Turns every track of a parsed MIDI file into Note objects by pairing each note start with a
' later end on the same channel and pitch, then merges all tracks into one queue sorted by start
' offset. A NoteOnEvent with positive velocity opens a note, while a NoteOffEvent or a
' zero-velocity NoteOnEvent closes one. Notes still open when a track ends are closed at that
' track's last event.
Imports DatMidiCSharpUtil
Imports System.Runtime.InteropServices
Imports Midi2XML

Public Class Note
    Public Property Offset As Integer
    Public Property Length As Integer
    Public Property Track As Integer
    Public Property Channel As Byte
    Public Property Pitch As Byte
    Public Property Velocity As Byte

    Public Shared Function FromMidi(ByVal Source As Midi2XML.MIDI) As ReusableQueue(Of DatMidiPlayer.Note)
        Dim List As New List(Of Note)
        For T As Integer = 0 To Source.Track.Length - 1
            Dim OpenNotes As New LinkedList(Of Note)
            For Each E As MidiEvent In Source.Track(T)
                ' Zero-velocity starts are excluded here so that the third branch treats them as
                ' ends.
                If TypeOf E Is NoteOnEvent AndAlso DirectCast(E, NoteOnEvent).Velocity > 0 Then
                    'Note On
                    Dim N As New Note()
                    N.Offset = E.TimeOffset
                    N.Track = T
                    N.Channel = DirectCast(E, NoteOnEvent).Channel
                    N.Pitch = DirectCast(E, NoteOnEvent).Pitch
                    N.Velocity = DirectCast(E, NoteOnEvent).Velocity
                    OpenNotes.AddLast(N)
                ElseIf TypeOf E Is NoteOffEvent Then
                    'Note Off
                    Dim O As NoteOffEvent = DirectCast(E, NoteOffEvent)
                    ' The earliest open note with the same channel and pitch is closed first; an
                    ' end with no open match is ignored.
                    Dim N As Note = OpenNotes.AsEnumerable.FirstOrDefault(Function(M As Note) M.Channel = O.Channel And M.Pitch = O.Pitch)
                    If N Is Nothing Then Continue For
                    OpenNotes.Remove(N)
                    ' Length is in the same ticks as TimeOffset, so a note opened at 480 and
                    ' closed at 960 gets 480.
                    N.Length = O.TimeOffset - N.Offset
                    List.Add(N)
                ElseIf TypeOf E Is NoteOnEvent AndAlso DirectCast(E, NoteOnEvent).Velocity = 0 Then
                    'Note Off
                    Dim O As NoteOnEvent = DirectCast(E, NoteOnEvent)
                    Dim N As Note = OpenNotes.AsEnumerable.FirstOrDefault(Function(M As Note) M.Channel = O.Channel And M.Pitch = O.Pitch)
                    If N Is Nothing Then Continue For
                    OpenNotes.Remove(N)
                    N.Length = O.TimeOffset - N.Offset
                    List.Add(N)
                End If
            Next
            ' A note opened at 100 on a track whose last event sits at 1000 gets length 900.
            Dim LastOffset As Integer = Source.Track(T)(Source.Track(T).Count - 1).TimeOffset
            For Each N As Note In OpenNotes
                N.Length = LastOffset - N.Offset
                List.Add(N)
            Next
            OpenNotes.Clear()
        Next
        ' List.Sort is unstable, so notes that share an offset may come out in any order.
        List.Sort(Function(a, b) a.Offset - b.Offset)
        For Each N As Note In List
            ' Notes on channel 9, the General MIDI percussion channel, get zero length whatever
            ' end was matched.
            If N.Channel = 9 Then
                N.Length = 0
            End If
        Next
        Return New ReusableQueue(Of Note)(List)
    End Function
End Class
