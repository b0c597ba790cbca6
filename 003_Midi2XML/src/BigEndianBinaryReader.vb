Imports System.Buffers.Binary
Imports System.IO
Imports System.Text

''' <summary>
''' Reads numbers most significant byte first, as the MIDI file format stores them.
''' </summary>
Public Class BigEndianBinaryReader
    Private ReadOnly Input As Stream

    Public Sub New(S As Stream)
        Input = S
    End Sub

    Public ReadOnly Property Position As Long
        Get
            Return Input.Position
        End Get
    End Property

    Public ReadOnly Property EndOfStream As Boolean
        Get
            Return Input.Position >= Input.Length
        End Get
    End Property

    Public Function ReadByte() As Byte
        Return ReadBytes(1)(0)
    End Function

    ''' <summary>
    ''' Returns the next byte and leaves it unread.
    ''' </summary>
    Public Function PeekByte() As Byte
        Dim Result As Byte = ReadByte()
        Input.Position -= 1
        Return Result
    End Function

    ''' <summary>
    ''' Throws EndOfStreamException when fewer than Count bytes are left.
    ''' </summary>
    Public Function ReadBytes(Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        Input.ReadExactly(Result, 0, Count)
        Return Result
    End Function

    Public Function ReadInt16() As Short
        Return BinaryPrimitives.ReadInt16BigEndian(ReadBytes(2))
    End Function

    Public Function ReadUInt16() As UShort
        Return BinaryPrimitives.ReadUInt16BigEndian(ReadBytes(2))
    End Function

    Public Function ReadInt24() As Integer
        Dim B As Byte() = ReadBytes(3)
        Return (CInt(B(0)) << 16) Or (CInt(B(1)) << 8) Or B(2)
    End Function

    Public Function ReadInt32() As Integer
        Return BinaryPrimitives.ReadInt32BigEndian(ReadBytes(4))
    End Function

    ''' <summary>
    ''' A variable-length quantity: 7 bits a byte, the top bit set on every byte but the last, e.g.
    ''' &amp;H81 &amp;H00 gives 128.
    ''' </summary>
    Public Function ReadVariableLengthInt() As Integer
        Dim Result As Integer = 0
        Dim B As Byte
        Do
            B = ReadByte()
            Result = (Result << 7) Or (B And &H7F)
        Loop While (B And &H80) <> 0
        Return Result
    End Function

    ''' <summary>
    ''' A chunk ID such as "MThd" or "MTrk".
    ''' </summary>
    Public Function Read4CharString() As String
        Return Encoding.ASCII.GetString(ReadBytes(4))
    End Function

    Public Sub Close()
        Input.Close()
    End Sub
End Class
