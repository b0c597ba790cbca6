Imports System.IO

''' <summary>
''' Writes the small Standard MIDI Files that the tests read.
''' </summary>
Module MidiBytes
    ''' <summary>
    ''' An MTrk chunk around the given bytes, each event with its delta time.
    ''' </summary>
    Function Track(ParamArray Data As Integer()) As Byte()
        Dim Length = BitConverter.GetBytes(Data.Length).Reverse()
        Return Text.Encoding.ASCII.GetBytes("MTrk").Concat(Length).Concat(Data.Select(Function(B) CByte(B))).ToArray()
    End Function

    ''' <summary>
    ''' The MThd chunk, format 1, followed by the tracks.
    ''' </summary>
    Function Smf(Division As Integer, ParamArray Tracks As Byte()()) As Byte()
        Dim Header As Byte() = {AscW("M"c), AscW("T"c), AscW("h"c), AscW("d"c), 0, 0, 0, 6, 0, 1, 0, CByte(Tracks.Length), CByte(Division >> 8), CByte(Division And &HFF)}
        Return Header.Concat(Tracks.SelectMany(Function(T) T)).ToArray()
    End Function

    Function Parse(Bytes As Byte()) As Midi2XML.MIDI
        Return Midi2XML.MIDI.FromStream(New MemoryStream(Bytes))
    End Function

    Function WriteTemp(Bytes As Byte()) As String
        Dim FilePath = Path.Combine(Directory.CreateTempSubdirectory().FullName, "song.mid")
        File.WriteAllBytes(FilePath, Bytes)
        Return FilePath
    End Function
End Module
