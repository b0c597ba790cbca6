''' <summary>
''' Status &amp;HFF: the base of every meta event, whose type byte picks the class.
''' </summary>
Public MustInherit Class MetaEvent
    Inherits MidiEvent
End Class
