Imports System.IO
Imports System.Threading
Imports DatMidiPlayer
Imports Xunit

''' <summary>
''' Starts the built player as its users do; the test command gives these tests a display.
''' </summary>
Public Class PlayerJobTests
    ' Two tracks at 96 ticks a beat: 120 BPM, then 240 BPM from tick 96.
    Private Shared ReadOnly Song As Byte() = Smf(96,
        Track(0, &HFF, &H51, 3, &H7, &HA1, &H20, 0, &HC0, 5, 0, &H90, 60, 100,
              96, &HFF, &H51, 3, &H3, &HD0, &H90, 0, &H80, 60, 64, 0, &HFF, &H2F, 0),
        Track(48, &HB1, 7, 100, 96, &H91, 64, 80, 48, &HE1, 0, &H50, 48, &H81, 64, 0, 0, &HFF, &H2F, 0))

    ''' <summary>
    ''' Runs the built player through dotnet with all three streams redirected, so a test can type a
    ''' path and read the stub device's lines; ArgumentList keeps each argument whole even with
    ''' spaces.
    ''' </summary>
    Private Shared Function StartPlayer(ParamArray Args As String()) As Process
        Dim Info As New ProcessStartInfo("dotnet") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "DatMidiPlayer.dll"))
        For Each Arg In Args
            Info.ArgumentList.Add(Arg)
        Next
        Return Process.Start(Info)
    End Function

    Private Shared Function RunTool(Tool As String, ParamArray Args As String()) As String
        Using P = Process.Start(New ProcessStartInfo(Tool, Args) With {.RedirectStandardOutput = True})
            ' Reading starts before the wait so a full output pipe cannot hold the tool back;
            ' thirty seconds is the limit.
            Dim Output = P.StandardOutput.ReadToEndAsync()
            Assert.True(P.WaitForExit(30000), Tool & " did not end")
            Return Output.Result.Trim()
        End Using
    End Function

    <Fact>
    Public Sub SendsEveryChannelEventInTimeFollowingTempoChanges()
        Dim Lines As New List(Of String), Seconds As New List(Of Double)
        Using Player = StartPlayer(WriteTemp(Song))
            Dim Clock = Stopwatch.StartNew()
            ' Output lines arrive on another thread, so each line and its arrival time are added
            ' under the lock to keep both lists aligned.
            AddHandler Player.OutputDataReceived, Sub(Sender, E)
                                                      If E.Data Is Nothing Then Return
                                                      SyncLock Lines
                                                          Lines.Add(E.Data)
                                                          Seconds.Add(Clock.Elapsed.TotalSeconds)
                                                      End SyncLock
                                                  End Sub
            Player.BeginOutputReadLine()
            ' Waits for all seven expected messages or thirty seconds, whichever comes first.
            Do While Lines.Count < 7 AndAlso Clock.Elapsed.TotalSeconds < 30
                Thread.Sleep(50)
            Loop
            ' A second past the song's end, nothing more is sent.
            Thread.Sleep(1000)
            Player.Kill()
        End Using

        SyncLock Lines
            ' Both tracks merge by tick: program change and note 60 at 0, control change at 48,
            ' note-off at 96, note 64 at 144, pitch bend at 192 with &H00 &H50 = 80 × 128 = 10240,
            ' note-off at 240.
            Assert.Equal({"ProgramChange 0 5", "NoteOn 0 60 100", "ControlChange 1 7 100", "NoteOff 0 60 64",
                          "NoteOn 1 64 80", "PitchBend 1 10240", "NoteOff 1 64 0"}, Lines)
            ' 96 ticks at 120 BPM, then 144 at 240 BPM: 0.875 s, where 120 BPM throughout gives 1.25 s.
            Assert.InRange(Seconds(6) - Seconds(0), 0.7, 1.1)
        End SyncLock

        ' Without a tempo event, 96 ticks at 120 BPM take half a second.
        Using Player = StartPlayer(WriteTemp(Smf(96, Track(0, &H90, 60, 100, 96, &H80, 60, 0, 0, &HFF, &H2F, 0))))
            ' The clock starts once the note-on is read, so start-up time is not counted.
            Dim NoteOn = Player.StandardOutput.ReadLine()
            Dim Clock = Stopwatch.StartNew()
            Dim NoteOff = Player.StandardOutput.ReadLine()
            Clock.Stop()
            Player.Kill()
            Assert.Equal({"NoteOn 0 60 100", "NoteOff 0 60 0"}, {NoteOn, NoteOff})
            Assert.InRange(Clock.Elapsed.TotalSeconds, 0.3, 0.7)
        End Using
    End Sub

    <Fact>
    Public Sub AsksForTheFileWithoutAnArgument()
        ' An empty line cancels the dialog: the player ends with code 0, having printed only the
        ' prompt.
        Using Cancelled = StartPlayer()
            Cancelled.StandardInput.WriteLine()
            Assert.True(Cancelled.WaitForExit(30000))
            Assert.Equal(0, Cancelled.ExitCode)
            Assert.Equal("Open file (MIDI Files (*.mid)|*.mid): ", Cancelled.StandardOutput.ReadToEnd())
        End Using

        Using Chosen = StartPlayer()
            Chosen.StandardInput.WriteLine(WriteTemp(Song))
            Dim FirstLine = Chosen.StandardOutput.ReadLineAsync()
            Assert.True(FirstLine.Wait(30000))
            Chosen.Kill()
            ' The prompt is written without a line break, so the first played message follows it
            ' on the same line.
            Assert.Equal("Open file (MIDI Files (*.mid)|*.mid): ProgramChange 0 5", FirstLine.Result)
        End Using
    End Sub

    <Fact>
    Public Sub ScalesTheViewWithTheWindowWidth()
        Using Player = StartPlayer(WriteTemp(Song))
            ' Waits for the player's visible window, puts it at the screen's corner and widens it
            ' to 1458 pixels; Red reads the red value, 0 to 255, of one pixel.
            Dim Window = RunTool("xdotool", "search", "--sync", "--onlyvisible", "--pid", Player.Id.ToString())
            RunTool("xdotool", "windowmove", "--sync", Window, "0", "0")
            RunTool("xdotool", "windowsize", "--sync", Window, "1458", "768")
            Thread.Sleep(1000)
            Dim Red = Function(X As Integer, Y As Integer) RunTool("import", "-window", Window, "-crop", $"1x1+{X}+{Y}", "-format", "%[fx:int(255*r)]", "info:")
            ' Twice as wide, the 61-unit keyboard reaches 122 pixels up, to x 1458, and stays at the
            ' bottom; unscaled it would end at x 729 and begin at y 707.
            Dim Keyboard = Red(1400, 660)
            Dim AboveIt = Red(1400, 600)
            Player.Kill()
            Assert.NotEqual("96", Keyboard)
            Assert.Equal("96", AboveIt)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesATimeDivisionInFramesPerSecond()
        ' Division &HE728 has its top bit set, which marks frames per second; the player only
        ' reports it on standard error and plays nothing.
        Using Player = StartPlayer(WriteTemp(Smf(&HE728, Track(0, &H90, 60, 100, 96, &H80, 60, 0, 0, &HFF, &H2F, 0))))
            Dim Errors = Player.StandardError.ReadToEndAsync()
            Assert.True(Player.WaitForExit(30000))
            Assert.Equal(0, Player.ExitCode)
            Assert.Equal("Time Division in FPS is not supported.", Errors.Result.Trim())
            Assert.Equal("", Player.StandardOutput.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub EndsWithAMessageWithoutAnOutputDevice()
        ' Runs in-process: the shared device list is emptied and standard error captured, and the
        ' Finally block restores both so other tests find the one stub device again.
        Dim Devices = Midi.OutputDevice.InstalledDevices.ToList()
        Dim StandardError = Console.Error
        Dim Errors As New StringWriter()
        Midi.OutputDevice.InstalledDevices.Clear()
        Console.SetError(Errors)
        Try
            Using Game As New MidiGame("")
                Game.Run()
            End Using
        Finally
            Console.SetError(StandardError)
            Midi.OutputDevice.InstalledDevices.AddRange(Devices)
        End Try
        Assert.Equal("No Output Devices.", Errors.ToString().Trim())
    End Sub
End Class
