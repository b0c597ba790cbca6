''' <summary>
''' Meta event &amp;H2F; the last event of every track.
''' </summary>
Public Class EndOfTrack
    Inherits MetaEvent
End Class
