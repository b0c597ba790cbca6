Module Program

    ''' <summary>
    ''' Der Haupteinstiegspunkt für die Anwendung.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal args() As String)
        ' Only the first argument is used; without one, an empty path is passed.
        Dim FileName As String = ""
        If args.Length > 0 Then FileName = args(0)
        Using Game = New MidiGame(FileName)
            Game.Run()
        End Using
    End Sub

End Module
