' Stand-in for the MIDI output device that this machine lacks. It sounds nothing: each message it
' is sent becomes one line on standard output, such as "NoteOn 0 60 100", so a run shows what was
' played.
Namespace Global.Midi
    Public Class OutputDevice
        ''' <summary>
        ''' Always one device.
        ''' </summary>
        Public Shared ReadOnly InstalledDevices As New List(Of OutputDevice) From {New OutputDevice()}

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub SendNoteOn(Channel As Integer, Pitch As Integer, Velocity As Integer)
            Console.WriteLine("NoteOn {0} {1} {2}", Channel, Pitch, Velocity)
        End Sub

        Public Sub SendNoteOff(Channel As Integer, Pitch As Integer, Velocity As Integer)
            Console.WriteLine("NoteOff {0} {1} {2}", Channel, Pitch, Velocity)
        End Sub

        Public Sub SendControlChange(Channel As Integer, Control As Integer, Value As Integer)
            Console.WriteLine("ControlChange {0} {1} {2}", Channel, Control, Value)
        End Sub

        Public Sub SendProgramChange(Channel As Integer, Program As Integer)
            Console.WriteLine("ProgramChange {0} {1}", Channel, Program)
        End Sub

        Public Sub SendPitchBend(Channel As Integer, Value As Integer)
            Console.WriteLine("PitchBend {0} {1}", Channel, Value)
        End Sub
    End Class
End Namespace
