Module Program

    ''' <summary>
    ''' Der Haupteinstiegspunkt für die Anwendung.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal args() As String)
        ' Only the first argument is used; without one, an empty path is passed.
        Dim Midifile As String = ""
        If args.Length > 0 Then Midifile = args(0)
        Using Game = New MidiGame(Midifile)
            Game.Run()
        End Using
    End Sub

End Module
