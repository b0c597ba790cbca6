' Plays a MIDI file through the first installed MIDI output device while drawing an 88-key
' keyboard with falling note bars. The constructor and Initialize set up the window and open the
' device; LoadContent gets a file name, and LoadMidi parses the file into queues of notes, tempo
' changes and channel events that Update pops in offset order. InitializePlayer starts a clock
' that links wall time to song position. Each Update advances that clock, presses and releases
' keys in KeyDown and DownNotes, and sends due events to the device. Draw renders from KeyDown,
' DownNotes and the notes still queued, and both skip all work while MidiFile is Nothing.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Media
Imports System.IO
Imports Midi
Imports Midi2XML
Imports DatMidiCSharpUtil
Partial Public Class MidiGame
    Inherits Game
    ''' <summary>
    ''' One textured strip of a note bar, queued during Draw: the source tile in the Keys texture,
    ''' where to draw it, and a vertical scale that stretches the one-pixel body tile to the bar's
    ''' height.
    ''' </summary>
    Public Structure DrawNoteSequenceNode
        Public Property Position As Vector2
        Public Property TileX As Integer
        Public Property TileY As Integer
        Public Property TileWidth As Integer
        Public Property TileHeight As Integer
        Public Property YScale As Single
    End Structure

    Private WithEvents graphics As GraphicsDeviceManager
    Private WithEvents spb As SpriteBatch
    Private FileName As String
    Private Background As Color
    ''' <summary>
    ''' Scales the whole scene uniformly by window width over 729, so a layout built for 729x384
    ''' fills a resized window.
    ''' </summary>
    Private TransformMatrix As Matrix
    Private Rasterizer As RasterizerState

    Private T_Keys As Texture2D
    Private T_SolidWhite As Texture2D
    Private DebugFont As SpriteFont

    Private MidiDevice As OutputDevice
    Private MidiFile As Midi2XML.MIDI
    Private TicksPerBeat As Integer

    Private NoteList As ReusableQueue(Of Note)
    Private DownNotes As List(Of Note)
    Private TempoList As ReusableQueue(Of Tempo)
    Private ChannelEventList As ReusableQueue(Of ChannelEvent)
    Private CurrentBPM As Double
    ''' <summary>
    ''' BPMStartTick is the DateTime tick (100 ns units) at which the current tempo segment began,
    ''' and BPMStartOffset is the MIDI tick offset where it began; with CurrentBPM they map wall
    ''' time to song position.
    ''' </summary>
    Private BPMStartTick As Decimal
    Private BPMStartOffset As Decimal
    Private CurrentTimeTicks As Long
    Private CurrentOffset As Double
    ''' <summary>
    ''' Counts of sounding notes per key, index 0 to 87 for pitches 21 to 108; a count rather than a
    ''' flag keeps overlapping notes of one pitch down until the last one ends.
    ''' </summary>
    Private KeyDown As Integer()
    Private DrawBlackNoteSequence As List(Of DrawNoteSequenceNode)
    Private DrawWhiteNoteSequence As List(Of DrawNoteSequenceNode)

    Public Sub New(ByVal _FileName As String)
        graphics = New GraphicsDeviceManager(Me)
        graphics.PreferredBackBufferWidth = 729
        graphics.PreferredBackBufferHeight = 384
        Me.FileName = _FileName
        Me.IsMouseVisible = True
        Me.TransformMatrix = Matrix.Identity
        Me.Rasterizer = New RasterizerState() With {
            .CullMode = CullMode.None,
            .ScissorTestEnable = False
        }

        Me.Window.AllowUserResizing = True
        AddHandler Me.Window.ClientSizeChanged,
            Sub()
                ' Only the width ratio is used, for both axes; Draw divides the viewport height by
                ' M22 to place the keyboard in unscaled units.
                Me.TransformMatrix = Matrix.CreateScale(GraphicsDevice.Viewport.Width / graphics.PreferredBackBufferWidth)
            End Sub

        Content.RootDirectory = "Content"
        Background = Color.FromNonPremultiplied(96, 96, 96, 255)
    End Sub

    Protected Overrides Sub Initialize()
        ' Exit only asks the game to quit, so Exit Sub is needed to avoid indexing an empty device
        ' list.
        If OutputDevice.InstalledDevices.Count = 0 Then
            ShowMissingRequirementMessage(New Exception("No Output Devices."))
            Me.Exit()
            Exit Sub
        End If
        MidiDevice = OutputDevice.InstalledDevices.Item(0)
        MidiDevice.Open()
        MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadContent()
        spb = New SpriteBatch(Me.GraphicsDevice)

        T_Keys = Content.Load(Of Texture2D)("Keys")
        T_SolidWhite = Content.Load(Of Texture2D)("SolidWhite")

        DebugFont = Content.Load(Of SpriteFont)("DebugFont")

        ' A cancelled dialog leaves MidiFile Nothing, so Update and Draw do nothing until the game
        ' closes.
        If String.IsNullOrWhiteSpace(FileName) Then
            Dim Ofd As New Microsoft.Win32.OpenFileDialog
            Ofd.Filter = "MIDI Files (*.mid)|*.mid"
            If Ofd.ShowDialog = True Then
                FileName = Ofd.FileName
            Else
                Me.Exit()
                Exit Sub
            End If
        End If

        LoadMidi(FileName)
        If MidiFile IsNot Nothing Then InitializePlayer()
    End Sub

    Private Sub LoadMidi(ByVal Path As String)
        MidiFile = Midi2XML.MIDI.FromStream(New IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.Read))
        ' Frame-based time division has no ticks per beat, so the BPM clock cannot be used;
        ' MidiFile is cleared to disable playback.
        If MidiFile.Header.IsFPS Then
            ShowMissingRequirementMessage(New Exception("Time Division in FPS is not supported."))
            MidiFile = Nothing
            Me.Exit()
            Exit Sub
        End If

        TicksPerBeat = MidiFile.Header.TimeDivision

        NoteList = Note.FromMidi(MidiFile)
        DownNotes = New List(Of Note)
        TempoList = Tempo.FromMidi(MidiFile)
        ' Folds every track's events into one sequence with Concat, keeps only channel events, and
        ' sorts them by TimeOffset so Update can pop them in order; the sort is stable, so events
        ' at equal offsets keep track order.
        ChannelEventList = New ReusableQueue(Of ChannelEvent)(
            From E In MidiFile.Track.Aggregate(CType(New MidiEvent() {}, IEnumerable(Of MidiEvent)), Function(Acc As IEnumerable(Of MidiEvent), Trk As MTrk) Acc.Concat(Trk))
            Where TypeOf E Is ChannelEvent
            Order By E.TimeOffset
            Select CType(E, ChannelEvent)
        )
    End Sub

    Private Sub InitializePlayer()
        ' Without a tempo event the song plays at 120 BPM from its start.
        CurrentBPM = If(TempoList.HasElementLeft, TempoList.Peek.BPM, 120)
        ' The clock starts two seconds in the future, so the song begins at a negative offset,
        ' e.g. at 480 ticks per beat and 120 BPM it is -1920 ticks, and notes scroll in before the
        ' first one sounds.
        BPMStartTick = (Date.UtcNow + TimeSpan.FromSeconds(2)).Ticks
        BPMStartOffset = If(TempoList.HasElementLeft, TempoList.Peek.Offset, 0)
        KeyDown = New Integer(87) {}

        DrawBlackNoteSequence = New List(Of DrawNoteSequenceNode)()
        DrawWhiteNoteSequence = New List(Of DrawNoteSequenceNode)()
    End Sub

    Protected Overrides Sub UnloadContent()
        MidiDevice?.Close()
    End Sub

    Protected Overrides Sub Update(ByVal gt As GameTime)
        ' MidiFile stays Nothing when the dialog is cancelled or the file is refused, so nothing is
        ' played or drawn.
        If Not MidiFile Is Nothing Then
            CurrentTimeTicks = Date.UtcNow.Ticks
            ' Song position in MIDI ticks. DateTime ticks are 100 ns, so TicksPerMinute is
            ' 600000000. For example, at 480 ticks per beat and 120 BPM, one second (10000000)
            ' advances 480*120/600000000*10000000 = 960 ticks, two beats.
            CurrentOffset = (TicksPerBeat * CurrentBPM / TimeSpan.TicksPerMinute) * (CurrentTimeTicks - BPMStartTick) + BPMStartOffset

            ' For each tempo change passed, the wall time it happened is found with the old BPM
            ' and the segment is rebased. Example: 120 BPM, 480 ticks per beat, change at 960 from
            ' 0 gives 960 / 120 * 600000000 / 480 = 10000000 ticks, one second later. The loop
            ' handles several changes in one frame.
            While TempoList.HasElementLeft AndAlso TempoList.Peek.Offset <= CurrentOffset
                Dim Current As Tempo = TempoList.Pop
                BPMStartTick = BPMStartTick + CDec((Current.Offset - BPMStartOffset) / CurrentBPM * TimeSpan.TicksPerMinute / TicksPerBeat)
                BPMStartOffset = Current.Offset
                CurrentBPM = Current.BPM
                CurrentOffset = (TicksPerBeat * CurrentBPM / TimeSpan.TicksPerMinute) * (CurrentTimeTicks - BPMStartTick) + BPMStartOffset
            End While

            ' Compacts DownNotes in place: each kept note shifts left by the number removed so
            ' far, and ended notes release their key. Example: [A ended, B, C ended, D] becomes
            ' [B, D, C, D], and cutting the last move=2 slots leaves [B, D].
            Dim move As Integer = 0
            For i As Integer = 0 To DownNotes.Count - 1
                DownNotes(i - move) = DownNotes(i)

                If DownNotes(i).Offset + DownNotes(i).Length <= CurrentOffset Then
                    move += 1
                    KeyDown(DownNotes(i).Pitch - 21) -= 1
                End If
            Next
            DownNotes.RemoveRange(DownNotes.Count - move, move)

            ' Pitches outside 21 to 108 are popped but not tracked, since KeyDown covers only that
            ' range.
            While NoteList.HasElementLeft AndAlso NoteList.Peek.Offset <= CurrentOffset
                Dim E As Note = NoteList.Pop
                If E.Pitch >= 21 And E.Pitch < 109 Then
                    DownNotes.Add(E)
                    KeyDown(E.Pitch - 21) += 1
                End If
            End While

            ' Sound comes from these events, not from NoteList; only the five types below reach
            ' the device, and other channel events are popped and dropped.
            While ChannelEventList.HasElementLeft AndAlso ChannelEventList.Peek.TimeOffset <= CurrentOffset
                Dim E As ChannelEvent = ChannelEventList.Pop()
                If TypeOf E Is NoteOffEvent Then
                    Dim Message As NoteOffEvent = CType(E, NoteOffEvent)
                    MidiDevice.SendNoteOff(Message.Channel, Message.Pitch, Message.Velocity)
                ElseIf TypeOf E Is NoteOnEvent Then
                    Dim Message As NoteOnEvent = CType(E, NoteOnEvent)
                    MidiDevice.SendNoteOn(Message.Channel, Message.Pitch, Message.Velocity)
                ElseIf TypeOf E Is ControlChangeEvent Then
                    Dim Message As ControlChangeEvent = CType(E, ControlChangeEvent)
                    MidiDevice.SendControlChange(Message.Channel, Message.Control, Message.Value)
                ElseIf TypeOf E Is ProgramChangeEvent Then
                    Dim Message As ProgramChangeEvent = CType(E, ProgramChangeEvent)
                    MidiDevice.SendProgramChange(Message.Channel, Message.Program)
                ElseIf TypeOf E Is PitchBendEvent Then
                    Dim Message As PitchBendEvent = CType(E, PitchBendEvent)
                    MidiDevice.SendPitchBend(Message.Channel, Message.Value)
                End If
            End While
        End If
        MyBase.Update(gt)
    End Sub

    Protected Overrides Sub Draw(ByVal gt As GameTime)
        GraphicsDevice.Clear(Background)

        If Not MidiFile Is Nothing Then
            ' Immediate mode draws in call order, so each later draw lies over earlier ones.
            spb.Begin(SpriteSortMode.Immediate, BlendState.AlphaBlend, SamplerState.AnisotropicClamp, DepthStencilState.None, Rasterizer, Nothing, TransformMatrix)

            ' Top of the keyboard row in unscaled units, 61 pixels above the bottom; at the
            ' default size this is 384 - 61 = 323.
            Dim Y As Integer = CType(GraphicsDevice.Viewport.Height / TransformMatrix.M22, Integer) - 61
            For Index As Integer = 21 To 108
                If KeyDown(Index - 21) = 0 Then
                    spb.Draw(T_Keys, New Vector2(KeyImageLoader.GetKeyXOffset(Index), Y), KeyImageLoader.GetKeyUp(Index), Color.White)
                Else
                    spb.Draw(T_Keys, New Vector2(KeyImageLoader.GetKeyXOffset(Index), Y), KeyImageLoader.GetKeyDown(Index), Color.FromNonPremultiplied(186, 213, 254, 255))
                    spb.Draw(T_Keys, New Vector2(KeyImageLoader.GetKeyXOffset(Index), Y), KeyImageLoader.GetKeyHighLight(Index), Color.White)
                End If
            Next

            ' Vertical guide lines at fixed x positions, running from the top down to the
            ' keyboard.
            For Each X As Integer In {28, 126, 224, 322, 420, 518, 616, 714}
                spb.Draw(T_SolidWhite, New Rectangle(X, 0, 1, Y), Color.Gray)
            Next
            For Each X As Integer In {70, 168, 266, 364, 462, 560, 658}
                spb.Draw(T_SolidWhite, New Rectangle(X, 0, 1, Y), Color.DimGray)
            Next

            ' Pixels per MIDI tick: a note starting 480 ticks ahead has its lower edge 72 pixels
            ' above the keyboard.
            Dim UnitScale = 0.15F
            Dim IsBlack As Boolean
            ' Draws sounding notes, then queued ones; Exit For stops at the first queued note
            ' whose bottom is above the window, as later notes start later still.
            For Each E As Note In DownNotes.Concat(NoteList.PeekAll)
                If E.Pitch < 21 Or E.Pitch >= 109 Then Continue For

                IsBlack = KeyImageLoader.IsBlackNoteDictionary(E.Pitch - 21)
                Dim DrawNoteSequence As List(Of DrawNoteSequenceNode)
                If Not IsBlack Then
                    DrawNoteSequence = DrawWhiteNoteSequence
                Else
                    DrawNoteSequence = DrawBlackNoteSequence
                End If

                ' Y grows downward, so the note's start is the bar's bottom and its end the top,
                ' each with a 3-pixel cap. Example at Y = 323, a note 480 ticks ahead and 240
                ' long: UpStart 252, UpEnd 249, DownEnd 214, DownStart 217, body height 32.
                Dim DownEndLocation As Single = Y - CSng(E.Offset + E.Length - CurrentOffset) * UnitScale - 1
                Dim DownStartLocation As Single = DownEndLocation + 3
                Dim UpStartLocation As Single = Y - CSng(E.Offset - CurrentOffset) * UnitScale + 1
                Dim UpEndLocation As Single = UpStartLocation - 3
                ' A sounding note's bottom cap moves below Y, which the check before adding it
                ' excludes, so the bar ends at the keyboard and shrinks into it.
                If UpStartLocation > Y Then
                    UpEndLocation = Y
                    UpStartLocation = UpEndLocation + 3
                End If
                ' When the caps would overlap, the top cap is pushed up and the body height drops
                ' to zero, so a bar is never shorter than its two caps.
                If DownStartLocation > UpEndLocation Then
                    DownStartLocation = UpEndLocation
                    DownEndLocation = DownStartLocation - 3
                End If

                If UpStartLocation - 1 <= 0 Then Exit For

                ' The bar is two pixels wider than its key and starts two pixels left of it;
                ' SkinLocationX picks the white-key or black-key tile column.
                Dim X As Single = KeyImageLoader.KeyXOffsetDictionary(E.Pitch - 21) - 2
                Dim SkinLocationX As Integer
                If Not IsBlack Then
                    SkinLocationX = 58 - 2
                Else
                    SkinLocationX = 151 - 2
                End If
                Dim BarWidth As Integer = KeyImageLoader.KeyWidthDictionary(E.Pitch - 21) + 2

                If UpStartLocation <= Y Then
                    DrawNoteSequence.Add(New DrawNoteSequenceNode() With {
                        .Position = New Vector2(X, UpEndLocation),
                        .TileX = SkinLocationX,
                        .TileY = 250,
                        .TileWidth = BarWidth,
                        .TileHeight = 3,
                        .YScale = 1
                    })
                End If

                DrawNoteSequence.Add(New DrawNoteSequenceNode() With {
                    .Position = New Vector2(X, DownStartLocation),
                    .TileX = SkinLocationX,
                    .TileY = 241,
                    .TileWidth = BarWidth,
                    .TileHeight = 1,
                    .YScale = UpEndLocation - DownStartLocation
                })

                DrawNoteSequence.Add(New DrawNoteSequenceNode() With {
                    .Position = New Vector2(X, DownEndLocation),
                    .TileX = SkinLocationX,
                    .TileY = 231,
                    .TileWidth = BarWidth,
                    .TileHeight = 3,
                    .YScale = 1
                })
            Next

            ' Every bar's first layer, taken 30 pixels left of the tile and 2 wider, is drawn
            ' before any second layer, so it lies beneath all bars; white lists come first so
            ' black bars cover white ones.
            For Each Item As DrawNoteSequenceNode In DrawWhiteNoteSequence.Concat(DrawBlackNoteSequence)
                spb.Draw(T_Keys, Item.Position, New Rectangle(Item.TileX - 30, Item.TileY, Item.TileWidth + 2, Item.TileHeight), Color.White, 0, New Vector2(0, 0), New Vector2(1, Item.YScale), SpriteEffects.None, 0)
            Next
            For Each Item As DrawNoteSequenceNode In DrawWhiteNoteSequence.Concat(DrawBlackNoteSequence)
                spb.Draw(T_Keys, Item.Position, New Rectangle(Item.TileX, Item.TileY, Item.TileWidth, Item.TileHeight), Color.FromNonPremultiplied(186, 213, 254, 255), 0, New Vector2(0, 0), New Vector2(1, Item.YScale), SpriteEffects.None, 0)
                spb.Draw(T_Keys, Item.Position, New Rectangle(Item.TileX + 30, Item.TileY, Item.TileWidth, Item.TileHeight), Color.White, 0, New Vector2(0, 0), New Vector2(1, Item.YScale), SpriteEffects.None, 0)
            Next

            ' The lists are rebuilt each frame, so they are emptied for the next Draw.
            DrawBlackNoteSequence.Clear()
            DrawWhiteNoteSequence.Clear()
            spb.End()
        End If

        MyBase.Draw(gt)
    End Sub
End Class
