Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports SocketClient
Imports Xunit

'客户端窗口：显示真实的 frmClient，对面是 127.0.0.1:11000 上的一个普通 TCP 服务端
Public Class frmClientTests
    Implements IDisposable

    Private form As New frmClient()
    Private listener As New TcpListener(IPAddress.Loopback, 11000)
    Private peer As Socket

    Private Sub ShowConnected()
        listener.Start()
        ' Show raises Load, which connects synchronously; AcceptSocket then takes that already
        ' queued connection.
        form.Show()
        peer = listener.AcceptSocket()
        peer.ReceiveTimeout = 5000
    End Sub

    Private Function List() As ListBox.ObjectCollection
        Return CType(form.Controls("ListBox1"), ListBox).Items
    End Function

    Private Function Receive() As String
        ' One Receive is read as one whole message, the same way the form itself reads.
        Dim buffer(1024) As Byte
        Return Encoding.UTF8.GetString(buffer, 0, peer.Receive(buffer))
    End Function

    <Fact>
    Public Sub StartSaysConnected()
        ShowConnected()
        Assert.Equal("连接服务端成功!", List(0))
    End Sub

    <Fact>
    Public Sub StartWithoutServerListsTheError()
        ' This captures the message that a failed connect to the same endpoint produces, because
        ' the form lists ex.Message when Connect throws.
        Dim expected As String = Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 11000)).Message
        form.Show()
        Assert.Equal(expected, List(0))
        '未连接时发送什么也不做
        CType(form.Controls("Button1"), Button).PerformClick()
        ' IsConnected stayed false, so the click returns before it sends or lists anything.
        Assert.Equal(1, List.Count)
    End Sub

    <Fact>
    Public Sub SendGoesOut()
        ShowConnected()
        Dim box As TextBox = CType(form.Controls("TextBox1"), TextBox)
        box.Text = "你好"
        CType(form.Controls("Button1"), Button).PerformClick()
        Assert.Equal("Chat|你好", Receive())
        Assert.Equal("本地信息: 你好", List(1))
        Assert.Equal("", box.Text)

        '服务端重置连接后不再发送
        peer.LingerState = New LingerOption(True, 0)
        ' A zero linger time makes Close send a reset; the form's reader gets a SocketException,
        ' treats it as zero bytes and clears IsConnected during the pause.
        peer.Close()
        Pump(Function() False, 0.2)
        CType(form.Controls("Button1"), Button).PerformClick()
        Assert.Equal(2, List.Count)
    End Sub

    <Fact>
    Public Sub ChatAndExitAreListed()
        ShowConnected()
        peer.Send(Encoding.UTF8.GetBytes("Chat|你好"))
        ' Waiting for each line keeps the two messages in separate Receives; merged into one
        ' string they would be parsed as a single message.
        Pump(Function() List.Count > 1)
        peer.Send(Encoding.UTF8.GetBytes("Exit|再见"))
        Pump(Function() List.Count > 2)
        Assert.Equal({"连接服务端成功!", "远程信息: 你好", "远程信息: 再见"}, List.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub ClosingTellsTheServer()
        ShowConnected()
        form.Close()
        ' FormClosing appends the window handle after this prefix, so only the prefix is checked.
        Assert.StartsWith("Exit|客户端退出: ", Receive())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close runs FormClosing, which sends Exit only while IsConnected is still true.
        form.Close()
        If peer IsNot Nothing Then peer.Close()
        listener.Stop()
    End Sub
End Class
