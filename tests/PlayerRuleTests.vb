Imports DatMidiPlayer
Imports Xunit

Public Class PlayerRuleTests
    <Fact>
    Public Sub PairsNoteStartsWithTheirEnds()
        ' In absolute ticks, 60 opens at 0 and 10 and closes at 20 and 30; drum 36 spans 30 to 40
        ' yet gets length 0; 67 opens at 60 and the track ends at 100.
        Dim Notes = Note.FromMidi(Parse(Smf(96, Track(
            0, &H80, 70, 0,
            0, &H90, 71, 0,
            0, &H90, 60, 100,
            10, &H90, 60, 90,
            10, &H90, 60, 0,
            10, &H80, 60, 0,
            0, &H99, 36, 100,
            10, &H89, 36, 0,
            0, &H9A, 64, 100,
            20, &H8A, 64, 0,
            0, &H90, 67, 100,
            40, &HFF, &H2F, 0)))).PeekAll().ToList()

        ' Ends with no open note are ignored; velocity 0 ends the earliest open 60 first; 67 is
        ' never closed and lasts to the track's end; channel 9 is percussion, channel 10 is not.
        Assert.Equal({"0:60:20:100", "10:60:20:90", "30:36:0:100", "40:64:20:100", "60:67:40:100"},
                     Notes.Select(Function(N) $"{N.Offset}:{N.Pitch}:{N.Length}:{N.Velocity}"))
    End Sub

    <Fact>
    Public Sub OrdersTemposAcrossTracksAndTruncatesBpm()
        ' &H0AAE60 is 700000 µs a beat, so 60,000,000 / 700,000 = 85.714..., reported as 85.71;
        ' the second track's tempo comes first because offsets, not tracks, set the order.
        Dim Tempos = Tempo.FromMidi(Parse(Smf(96,
            Track(96, &HFF, &H51, 3, &HA, &HAE, &H60, 0, &HFF, &H2F, 0),
            Track(0, &HFF, &H51, 3, &H7, &HA1, &H20, 0, &HFF, &H2F, 0)))).PeekAll().ToList()

        Assert.Equal({0, 96}, Tempos.Select(Function(T) T.Offset))
        Assert.Equal({120.0, 85.71}, Tempos.Select(Function(T) T.BPM))
    End Sub

    <Fact>
    Public Sub PlacesKeysOnTheKeyboardOnly()
        ' Key 60 sits 322 units from the keyboard's left; keys 20 and 109 get zero-size images.
        Assert.Equal(322, KeyImageLoader.GetKeyXOffset(60))
        Assert.True(KeyImageLoader.GetKeyUp(20).Size.Equals(New Microsoft.Xna.Framework.Point(0, 0)))
        Assert.True(KeyImageLoader.GetKeyDown(109).Size.Equals(New Microsoft.Xna.Framework.Point(0, 0)))
    End Sub
End Class
