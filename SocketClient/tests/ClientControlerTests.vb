Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports SocketClient
Imports Xunit

'记录 ClientControler 发来的事件
Class ClientEventLog
    Inherits EventLog
    Implements IProcessor

    ''' <summary>
    ''' Each callback only records its argument under the callback's name, so a test can wait for
    ''' that event with Take and inspect what it carried.
    ''' </summary>
    Public Sub ProcessData(ByVal receivedData As Object) Implements IProcessor.ProcessData
        Add("ProcessData", receivedData)
    End Sub

    Public Sub connetData(ByVal conData As Object) Implements IProcessor.connetData
        Add("connetData", conData)
    End Sub

    Public Sub OnError(ByVal errData As Object) Implements IProcessor.OnError
        Add("OnError", errData)
    End Sub
End Class

'ClientControler：对端是本机端口上的一个普通 TCP 服务端
Public Class ClientControlerTests
    Implements IDisposable

    Private Const Port As Integer = 4540
    Private log As New ClientEventLog()
    ''' <summary>
    ''' The fake server listens on loopback at this fixed port and is created fresh for each test;
    ''' Dispose stops it.
    ''' </summary>
    Private listener As New TcpListener(IPAddress.Loopback, Port)
    Private client As ClientControler
    Private peer As Socket

    Private Sub NewClient()
        ' This context is set before the controller is built, so events posted through it run
        ' inside the DoEvents loop that Pump drives while Take waits.
        SynchronizationContext.SetSynchronizationContext(New Forms.WindowsFormsSynchronizationContext())
        client = New ClientControler("127.0.0.1", Port, log)
    End Sub

    Private Sub Connect()
        ' The listener starts before the client is created so the client's connect finds it;
        ' AcceptSocket then blocks until that connection arrives.
        listener.Start()
        NewClient()
        peer = listener.AcceptSocket()
        ' With a five second timeout, a missing reply makes Receive fail instead of hanging the
        ' test.
        peer.ReceiveTimeout = 5000
        Assert.Equal(True, log.Take("connetData"))
    End Sub

    '消息的类别、标志与内容
    Private Function Read(ByVal m As Message) As String
        Return String.Format("{0} {1} {2}", m.Class, m.Flag, Encoding.UTF8.GetString(m.Content))
    End Function

    Private Function Frame(ByVal text As String) As Byte()
        Return New Message(1, 2, Encoding.UTF8.GetBytes(text)).ToBytes()
    End Function

    <Fact>
    Public Sub FramesFromServerRaiseProcessData()
        Connect()
        ' Two frames sent together check that one read is split into two ProcessData calls, in
        ' order.
        peer.Send(Frame("你好").Concat(Frame("再见")).ToArray())
        Assert.Equal("1 2 你好", Read(log.Take("ProcessData")))
        Assert.Equal("1 2 再见", Read(log.Take("ProcessData")))

        Dim split As Byte() = Frame("分两次")
        ' The first four bytes stop inside the six-byte header, and the pause lets the client
        ' receive them alone, so the frame must be rebuilt from two reads.
        peer.Send(split, 4, SocketFlags.None)
        Pump(Function() False, 0.2)
        peer.Send(split, 4, split.Length - 4, SocketFlags.None)
        Assert.Equal("1 2 分两次", Read(log.Take("ProcessData")))
    End Sub

    <Fact>
    Public Sub SendDataAndClose()
        Connect()
        client.SendData(New Message(3, 4, Encoding.UTF8.GetBytes("你好")))
        Dim reader As New BinaryReader(New NetworkStream(peer))
        ' The header is six bytes and the content length is the Int32 at offset 2; for the two
        ' three-byte UTF-8 characters it reads 6, making a 12-byte frame.
        Dim head As Byte() = reader.ReadBytes(6)
        Assert.Equal("3 4 你好", Read(Message.FromBytes(head.Concat(reader.ReadBytes(BitConverter.ToInt32(head, 2))).ToArray())))

        client.Close()
        ' Receive returning 0 shows that Close ended the connection from the client side.
        Assert.Equal(0, peer.Receive(New Byte(0) {}))
    End Sub

    <Fact>
    Public Sub WithoutServerConnectFailsAndSendDataRaisesOnError()
        NewClient()
        ' With no listener the connect fails and connetData carries False; SendData then reports
        ' the failure through OnError rather than throwing.
        Assert.Equal(False, log.Take("connetData"))
        client.SendData(New Message(3, 4, Encoding.UTF8.GetBytes("你好")))
        Assert.Equal("不能连接到服务器", log.Take("OnError"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If peer IsNot Nothing Then peer.Close()
        listener.Stop()
    End Sub
End Class
