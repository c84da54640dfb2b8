Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports SocketServer
Imports Xunit

'记录 ServerControler 发来的事件
Class ServerEventLog
    Inherits EventLog
    Implements ServerEvent

    ''' <summary>
    ''' Each ServerEvent callback only records its argument by name, so Take can wait for it.
    ''' </summary>
    Public Sub userEnter(ByVal data As Object) Implements ServerEvent.userEnter
        Add("userEnter", data)
    End Sub

    Public Sub gotData(ByVal data As Object) Implements ServerEvent.gotData
        Add("gotData", data)
    End Sub

    Public Sub delUser(ByVal data As Object) Implements ServerEvent.delUser
        Add("delUser", data)
    End Sub

    Public Sub Onsend(ByVal data As Object) Implements ServerEvent.Onsend
        Add("Onsend", data)
    End Sub
End Class

'ServerControler：对端是一个普通的 TCP 客户端
Public Class ServerControlerTests
    Implements IDisposable

    Private Const Port As Integer = 4530
    Private log As New ServerEventLog()
    Private server As ServerControler
    Private peer As TcpClient

    '真实程序的目录里有策略文件；dotnet test 下 Application.StartupPath 是测试宿主的目录
    Friend Shared Function NewServer(ByVal log As ServerEventLog) As ServerControler
        ' Overwrite is on, so building a controller again does not fail on a file left by an
        ' earlier test.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clientaccesspolicy.xml"), Path.Combine(Forms.Application.StartupPath, "clientaccesspolicy.xml"), True)
        ' This is set before the controller exists, so events posted through the current context
        ' run inside Pump's DoEvents loop.
        SynchronizationContext.SetSynchronizationContext(New Forms.WindowsFormsSynchronizationContext())
        Return New ServerControler(log, Port)
    End Function

    '开启监听，连上一个客户端，返回 userEnter 带来的 ServerMessage
    Private Function Connect() As ServerMessage
        server = NewServer(log)
        server.StartupSocketServer()
        ' The connect is retried inside Pump until it succeeds or five seconds pass, so the test
        ' does not depend on when the listener becomes ready; a refused attempt leaves peer
        ' Nothing.
        Pump(Function()
                 Try
                     peer = New TcpClient("127.0.0.1", Port)
                 Catch ex As SocketException
                 End Try
                 Return peer IsNot Nothing
             End Function)
        ' userEnter carries the ServerMessage for the accepted connection, and the tests use its
        ' Socket and Stream.
        Return CType(log.Take("userEnter"), ServerMessage)
    End Function

    '消息的类别、标志与内容
    Private Function Read(ByVal m As Message) As String
        Return String.Format("{0} {1} {2}", m.Class, m.Flag, Encoding.UTF8.GetString(m.Content))
    End Function

    Private Function ReadFrame() As Message
        Dim reader As New BinaryReader(peer.GetStream())
        ' The header is read first, then exactly as many bytes as the Int32 at offset 2 gives; the
        ' reader is never disposed, so the network stream stays open for later reads.
        Dim head As Byte() = reader.ReadBytes(6)
        Return Message.FromBytes(head.Concat(reader.ReadBytes(BitConverter.ToInt32(head, 2))).ToArray())
    End Function

    <Fact>
    Public Sub ClientFramesAndCloseRaiseEvents()
        Dim client As ServerMessage = Connect()
        ' The ServerMessage's socket is the server's end, so its remote endpoint equals the
        ' client's local endpoint.
        Assert.Equal(peer.Client.LocalEndPoint, client.Socket.RemoteEndPoint)

        Dim frames As Byte() = New Message(1, 2, Encoding.UTF8.GetBytes("你好"), Nothing).ToBytes().Concat(New Message(3, 4, Encoding.UTF8.GetBytes("再见"), Nothing).ToBytes()).ToArray()
        peer.GetStream().Write(frames, 0, frames.Length)
        ' Only the first gotData is taken, and the test relies on later bytes landing in the same
        ' data.Stream, so it keeps draining that stream until two messages are collected.
        Dim data As ServerMessage = CType(log.Take("gotData"), ServerMessage)
        Dim got As New List(Of String)
        Dim m As Message = Nothing
        Pump(Function()
                 While data.Stream.Read(m)
                     got.Add(Read(m))
                 End While
                 Return got.Count = 2
             End Function)
        Assert.Equal({"1 2 你好", "3 4 再见"}, got)

        peer.Close()
        ' Closing the client raises delUser; only the fact that it was raised is checked.
        Assert.NotNull(log.Take("delUser"))
    End Sub

    '两个客户端交错发来的帧各归各的连接
    <Fact>
    Public Sub TwoClientsFramesStayApart()
        Connect()
        Dim first As TcpClient = peer
        peer = New TcpClient("127.0.0.1", Port)
        log.Take("userEnter")
        Dim half As Byte() = New Message(1, 2, Encoding.UTF8.GetBytes("甲"), Nothing).ToBytes()
        ' Only four bytes of the first client's frame are sent, leaving an incomplete header in
        ' that connection's buffer while the other client sends.
        first.GetStream().Write(half, 0, 4)
        log.Take("gotData")
        Dim whole As Byte() = New Message(3, 4, Encoding.UTF8.GetBytes("乙"), Nothing).ToBytes()
        peer.GetStream().Write(whole, 0, whole.Length)
        Dim m As Message = Nothing
        Dim data As ServerMessage = CType(log.Take("gotData"), ServerMessage)
        ' This gotData belongs to the second client, and its stream yields that client's frame
        ' with none of the first client's bytes mixed in.
        Assert.Equal(peer.Client.LocalEndPoint, data.Socket.RemoteEndPoint)
        Assert.True(data.Stream.Read(m))
        Assert.Equal("3 4 乙", Read(m))

        ' The rest of the frame completes the first client's message only in that connection's own
        ' buffer.
        first.GetStream().Write(half, 4, half.Length - 4)
        data = CType(log.Take("gotData"), ServerMessage)
        Assert.Equal(first.Client.LocalEndPoint, data.Socket.RemoteEndPoint)
        Assert.True(data.Stream.Read(m))
        Assert.Equal("1 2 甲", Read(m))
        first.Close()
    End Sub

    <Fact>
    Public Sub SendMessageFormsPutFramesOnTheWire()
        Dim client As ServerMessage = Connect()

        ' The text form builds the frame from the given class 1 and flag 2 and raises Onsend with
        ' the same ServerMessage.
        server.SendMessage("你好", client, 1, 2)
        Assert.Equal("1 2 你好", Read(ReadFrame()))
        Assert.Same(client, log.Take("Onsend"))

        ' When given a socket, Onsend carries a text that names the client endpoint and the
        ' content.
        server.SendMessage(New Message(3, 4, Encoding.UTF8.GetBytes("谁"), Nothing), client.Socket)
        Assert.Equal("3 4 谁", Read(ReadFrame()))
        Assert.Equal("服务端=>客户端[" + peer.Client.LocalEndPoint.ToString() + "]:谁", log.Take("Onsend"))

        ' A Message sent with a ServerMessage puts the frame on the wire but raises no Onsend; the
        ' pause gives a late event time to arrive before the count is checked.
        server.SendMessage(New Message(5, 6, Encoding.UTF8.GetBytes("无"), Nothing), client)
        Assert.Equal("5 6 无", Read(ReadFrame()))
        Pump(Function() False, 0.2)
        Assert.Equal(0, log.Count("Onsend"))
    End Sub

    <Fact>
    Public Sub StopServerRefusesNewConnections()
        Connect()
        server.StopServer()
        Pump(Function() False, 0.2)
        ' Once StopServer has run, a new connection to the same port is refused.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If peer IsNot Nothing Then peer.Close()
        ' This runs after every test, including the one that has already stopped the server.
        server.StopServer()
    End Sub
End Class

'端口 943 上的策略文件服务，由 ServerControler 启动
Public Class PolicyServerTests

    ''' <summary>
    ''' The expected answer is the policy file, byte for byte.
    ''' </summary>
    Private policy As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clientaccesspolicy.xml"))

    Public Sub New()
        ' Only a controller is constructed, with no StartupSocketServer call, and the tests still
        ' expect port 943 to answer.
        ServerControlerTests.NewServer(New ServerEventLog())
    End Sub

    Private Function Connect() As TcpClient
        Return New TcpClient("127.0.0.1", 943)
    End Function

    Private Sub Send(ByVal peer As TcpClient, ByVal text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        peer.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    '发出（余下的）请求并结束发送，读到对方关闭为止
    Private Function Ask(ByVal peer As TcpClient, ByVal request As String) As Byte()
        Using peer
            Using answer As New MemoryStream()
                Send(peer, request)
                ' Shutting down the send side marks the end of the request; Poll waits up to
                ' 5,000,000 microseconds, five seconds, for an answer or a close.
                peer.Client.Shutdown(SocketShutdown.Send)
                Assert.True(peer.Client.Poll(5000000, SelectMode.SelectRead))
                ' CopyTo reads until the server closes, so a request that gets no answer yields an
                ' empty array.
                peer.GetStream().CopyTo(answer)
                Return answer.ToArray()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PolicyRequestGetsTheFile()
        Assert.Equal(policy, Ask(Connect(), "<policy-file-request/>"))

        '两个连接交错发来的请求各得其答
        Dim first As TcpClient = Connect()
        ' A partial request is left pending on one connection while another asks in full, which
        ' checks that each connection's bytes are kept apart.
        Send(first, "<policy-")
        Pump(Function() False, 0.2)
        Assert.Equal(policy, Ask(Connect(), "<policy-file-request/>"))
        ' The second half completes the first connection's request, and that connection also gets
        ' the file.
        Assert.Equal(policy, Ask(first, "file-request/>"))
    End Sub

    <Fact>
    Public Sub OtherRequestIsClosedUnanswered()
        ' A request that differs by one character gets no bytes back, only a close.
        Assert.Empty(Ask(Connect(), "<policy-file-request?>"))
        '请求未收完就断开的连接被关闭
        Assert.Empty(Ask(Connect(), "<policy-"))
    End Sub
End Class
