' Flattens the tempo events of all tracks into one queue ordered by offset, keeping each event's
' microseconds per quarter note and a derived BPM.
Imports Midi2XML

Public Class Tempo
    Public Property Offset As Integer
    Public Property MPQN As Integer
    Public ReadOnly Property BPM As Double
        Get
            Return Me._BPM
        End Get
    End Property
    Private _BPM As Double

    Public Shared Function FromMidi(ByVal Source As Midi2XML.MIDI) As DatMidiCSharpUtil.ReusableQueue(Of DatMidiPlayer.Tempo)
        ' OrderBy is stable, so tempos at the same offset keep their track order. BPM is truncated
        ' rather than rounded to two decimals, so a quotient of 133.337 becomes 133.33.
        Return New DatMidiCSharpUtil.ReusableQueue(Of Tempo)(From E As MidiEvent In Source.Track.Aggregate(CType(New MidiEvent() {}, IEnumerable(Of MidiEvent)), Function(Prev As IEnumerable(Of MidiEvent), N As MTrk) Prev.Concat(N)).Where(Function(E As MidiEvent) TypeOf E Is Midi2XML.Tempo).OrderBy(Function(E As MidiEvent) E.TimeOffset) Select New Tempo() With {
                                                                    .Offset = E.TimeOffset,
                                                                    .MPQN = DirectCast(E, Midi2XML.Tempo).MicrosecondsPerQuarterNote,
                                                                    ._BPM = Math.Floor(Midi2XML.MIDI.MicroSecondsPerMinute / DirectCast(E, Midi2XML.Tempo).MicrosecondsPerQuarterNote * 100) / 100})
    End Function
End Class
