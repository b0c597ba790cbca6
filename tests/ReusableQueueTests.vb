Imports DatMidiCSharpUtil
Imports Xunit

Public Class ReusableQueueTests
    <Fact>
    Public Sub PopsInOrderAndReplaysAfterReinitialize()
        ' Pop only advances a position: Count stays 3 after every item is popped, a further Pop
        ' throws, and Reinitialize rewinds so all three come back.
        Dim Queue As New ReusableQueue(Of Integer)({1, 2, 3})
        Dim Rest = Queue.PeekAll()
        Assert.Equal(1, Queue.Pop())
        Assert.Equal(2, Queue.Peek())
        ' PeekAll reads the position when enumerated, not when called.
        Assert.Equal({2, 3}, Rest)
        Queue.Pop()
        Queue.Pop()
        Assert.False(Queue.HasElementLeft)
        Assert.Equal(3, Queue.Count)
        Assert.Throws(Of IndexOutOfRangeException)(Function() Queue.Pop())

        Queue.Reinitialize()
        Assert.True(Queue.HasElementLeft)
        Assert.Equal({1, 2, 3}, Queue.PeekAll())
    End Sub
End Class
