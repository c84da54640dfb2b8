Imports SocketServer
Imports Xunit

'MessageStream：缓冲区里的字节凑成完整的消息才读出
Public Class MessageStreamTests

    Private stream As New MessageStream()
    Private m As Message

    Private Sub Write(ByVal ParamArray bytes As Byte())
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    <Fact>
    Public Sub PartialFrameWaitsForTheRest()
        ' The header gives class 1, flag 2 and a size of 2 from the bytes 2,0,0,0; only 65
        ' follows, so the frame stays buffered.
        Write(1, 2, 2, 0, 0, 0, 65)
        Assert.False(stream.Read(m))
        Write(66)
        Assert.True(stream.Read(m))
        Assert.Equal(New Byte() {65, 66}, m.Content)
        ' Both content bytes were consumed by the previous Read.
        Assert.False(stream.Read(m))
    End Sub

    <Fact>
    Public Sub FrameWithoutContentIsReadAtSixBytes()
        ' A size of zero makes the six header bytes a complete frame, with no content to wait for.
        Write(1, 2, 0, 0, 0, 0)
        Assert.True(stream.Read(m))
        Assert.Equal(0, m.Size)
    End Sub

    <Fact>
    Public Sub NegativeSizeDropsWhatIsBuffered()
        Write(1, 2, 255, 255, 255, 255, 7, 7)
        ' Here a size of -1 makes Read return False instead of throwing, and the two buffered 7s
        ' are dropped along with the header.
        Assert.False(stream.Read(m))
        Write(3, 4, 0, 0, 0, 0)
        ' Because the buffer was cleared, this header starts at offset 0 and is read as class 3.
        Assert.True(stream.Read(m))
        Assert.Equal(3, m.Class)
    End Sub
End Class
