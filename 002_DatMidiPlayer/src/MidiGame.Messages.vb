Partial Public Class MidiGame
    ''' <summary>
    ''' Tells the user what the machine or the file lacks; the caller then ends the game.
    ''' </summary>
    Private Sub ShowMissingRequirementMessage(ByVal Reason As Exception)
        Console.Error.WriteLine(Reason.Message)
    End Sub
End Class
