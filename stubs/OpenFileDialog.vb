' Stand-in for the Windows open-file dialog that this system lacks: it asks for the path on the
' console instead.
Namespace Global.Microsoft.Win32
    Public Class OpenFileDialog
        Public Property Filter As String
        Public Property FileName As String

        ''' <summary>
        ''' Names the filter and reads one line. A path sets FileName and gives True; an empty line
        ''' or the end of input gives False, as a cancel.
        ''' </summary>
        Public Function ShowDialog() As Boolean
            Console.Write("Open file (" & Filter & "): ")
            Dim Line As String = Console.ReadLine()
            If String.IsNullOrWhiteSpace(Line) Then Return False
            FileName = Line.Trim()
            Return True
        End Function
    End Class
End Namespace
