Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports SocketServer
Imports Xunit

'服务端窗口：显示真实的 frmServer，用一个普通的 TCP 客户端连到 127.0.0.1:11000
Public Class frmServerTests
    Implements IDisposable

    Private form As New frmServer()
    Private peer As TcpClient

    Public Sub New()
        form.Show()
        ' Listen posts the startup line only after Bind and Listen, so once it appears,
        ' connections to port 11000 are accepted.
        Pump(Function() List.Count > 0)
    End Sub

    Private Function List() As ListBox.ObjectCollection
        Return CType(form.Controls("ListBox1"), ListBox).Items
    End Function

    '连上服务端并发一条聊天，等它显示出来（此时服务端已接受连接）
    Private Sub ConnectAndChat(ByVal text As String)
        peer = New TcpClient("127.0.0.1", 11000)
        peer.ReceiveTimeout = 5000
        Send("Chat|" + text)
        ' A second line in the list means the chat was shown, so the form has accepted the socket
        ' and set IsRun.
        Pump(Function() List.Count > 1)
    End Sub

    Private Sub Send(ByVal data As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(data)
        peer.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Private Function Receive() As String
        Dim buffer(1024) As Byte
        Return Encoding.UTF8.GetString(buffer, 0, peer.GetStream().Read(buffer, 0, buffer.Length))
    End Function

    <Fact>
    Public Sub StartListensAndSaysSo()
        ' The server's own startup notice also goes through AddInfo, so it carries the same prefix
        ' as remote messages.
        Assert.Equal("远程信息: 服务端已启动，正在等待连接......", List(0))
        peer = New TcpClient("127.0.0.1", 11000)
        Assert.True(peer.Connected)
    End Sub

    <Fact>
    Public Sub ReceivedChatIsListed()
        ConnectAndChat("你好")
        Assert.Equal("远程信息: 你好", List(1))
    End Sub

    <Fact>
    Public Sub SendGoesOutOnlyToAConnectedClient()
        Dim box As TextBox = CType(form.Controls("TextBox1"), TextBox)
        box.Text = "没人听"
        CType(form.Controls("btnSend"), Button).PerformClick()
        ' With no client connected IsRun is false, so the click neither lists the text nor clears
        ' the box.
        Assert.Equal(1, List.Count)
        Assert.Equal("没人听", box.Text)

        ConnectAndChat("在吗")
        box.Text = "在"
        CType(form.Controls("btnSend"), Button).PerformClick()
        Assert.Equal("Chat|在", Receive())
        Assert.Equal("本地信息: 在", List(2))
        Assert.Equal("", box.Text)

        '客户端重置连接后不再发送
        peer.Client.LingerState = New LingerOption(True, 0)
        ' A zero linger time makes Close send a reset; the form's Receive throws, it treats that
        ' as a disconnect and clears IsRun, so the later click does nothing.
        peer.Client.Close()
        Pump(Function() False, 0.2)
        CType(form.Controls("btnSend"), Button).PerformClick()
        Assert.Equal(3, List.Count)
    End Sub

    <Fact>
    Public Sub ClientExitIsListedAndClosesTheConnection()
        peer = New TcpClient("127.0.0.1", 11000)
        peer.ReceiveTimeout = 5000
        ' Exit is sent without a Chat first; the form lists its text, then shuts down and closes
        ' the socket.
        Send("Exit|再见")
        Pump(Function() List.Count > 1)
        Assert.Equal("远程信息: 再见", List(1))
        ' An empty string means Read returned 0, which is how the server's shutdown shows up as
        ' end of stream.
        Assert.Equal("", Receive())
    End Sub

    <Fact>
    Public Sub ClosingTellsTheClient()
        ConnectAndChat("你好")
        form.Close()
        ' FormClosing sends Exit only while IsRun is true, and the window handle after the prefix
        ' is not checked.
        Assert.StartsWith("Exit|服务端退出: ", Receive())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form closes its listener, so the next test can bind port 11000 again.
        form.Close()
        If peer IsNot Nothing Then peer.Close()
    End Sub
End Class
