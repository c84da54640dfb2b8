' A single-client TCP chat server bound to the loopback address on port 11000, shown in a form's
' list box. On load, a background thread binds, accepts one connection and then loops receiving
' text framed as "Tag|text": Chat shows the text, and Exit ends the session. IsRun is shared
' between that thread and the UI: it is set once a client is accepted and cleared when the client
' disconnects or sends Exit. The Send button is ignored while IsRun is false. Closing the form
' sends Exit if a client is connected, closes the listener and aborts the thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SocketServer
Public Class frmServer
    Private listener As Socket, mySocket As Socket '侦听、通讯
    Private IsRun As Boolean = False '判断客户端是否以连接

    Private myThread As Thread '创建线程处理


    '创建一个窗体时运行
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        myThread = New Thread(AddressOf Listen) '实例化线程
        myThread.IsBackground = True '阻塞中的线程不妨碍程序退出
        myThread.Start() '启动线程
    End Sub

    '开始侦听客户端的连接并处理客户端发来的数据的函数
    Public Sub Listen()
        ' A VB array bound of 1024 gives 1025 bytes, so each Receive reads at most that much and
        ' every read is parsed as one message.
        Dim buffer(1024) As Byte '客户端发送过来的字节流
        Dim data As String = String.Empty '把客户端的字节流转换为此字符串
        Dim ipa As New IPEndPoint(IPAddress.Parse("127.0.0.1"), 11000) '实例化一个本地端点

        listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) '创建一个socket
        listener.Bind(ipa) '绑定终点
        listener.Listen(10) '开始侦听

        ' BeginInvoke runs AddInfo on the UI thread, and the message text travels in the sender
        ' argument, which AddInfo prints with ToString.
        Me.BeginInvoke(New EventHandler(AddressOf AddInfo), "服务端已启动，正在等待连接......", Nothing) '显示提示信息
        Try
            ' Only one client is accepted; once it leaves, the loop exits and the thread ends.
            mySocket = listener.Accept() '调用socket实例中的此函数可以堵塞线程
        Catch ex As SocketException
            Return '窗口关闭时侦听器已关闭
        End Try
        IsRun = True

        While True
            Dim len As Integer
            Try
                len = mySocket.Receive(buffer) '客户端发来的字节流长度
            Catch ex As SocketException
                len = 0
            End Try
            ' Receive returns 0 once the client closes its side; a reset counts the same.
            If len = 0 Then '客户端已断开连接
                IsRun = False
                mySocket.Close()
                Exit While
            End If
            data = Encoding.UTF8.GetString(buffer, 0, len) '把客户端的字节流转换为字符串
            ' A count of 2 keeps later bars in the text: "Chat|a|b" gives "Chat" and "a|b". Tags
            ' other than Chat or Exit are ignored.
            Dim da() As String = data.Trim().Split(New Char() {"|"c}, 2)
            Select Case da(0)
                Case "Chat"
                    Me.BeginInvoke(New EventHandler(AddressOf AddInfo), da(1), Nothing)
                Case "Exit"
                    IsRun = False
                    Me.BeginInvoke(New EventHandler(AddressOf AddInfo), da(1), Nothing)
                    mySocket.Shutdown(SocketShutdown.Both)
                    mySocket.Close()
                    Exit While
            End Select
        End While
    End Sub

    '发送按钮的事件处理函数
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        If Not IsRun Then Return '客户端未连接
        Dim data As Byte() = Encoding.UTF8.GetBytes("Chat|" + TextBox1.Text) '准备数据
        mySocket.Send(data) '发送
        ListBox1.Items.Add("本地信息: " + TextBox1.Text)
        TextBox1.Text = ""
    End Sub

    '添加客户端发送过来的信息
    Public Sub AddInfo(ByVal sender As Object, ByVal e As System.EventArgs)
        ListBox1.Items.Add("远程信息: " + sender.ToString())
    End Sub

    '窗口关闭掉事件时事件处理函数
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If IsRun = True Then
            ' Uses the same Exit|text framing the listen loop parses, so the peer learns the
            ' server is leaving.
            Dim data As Byte() = Encoding.UTF8.GetBytes("Exit|服务端退出: " + Me.Handle.ToString())
            mySocket.Send(data)
        End If

        ' Closing the listener makes a pending Accept throw SocketException, which the listen
        ' thread catches and returns from.
        listener.Close() '关闭侦听器
        mySocket = Nothing
        myThread.Abort() '关闭线程
    End Sub
End Class
End Namespace
