' A WinForms chat client connects over TCP to a local server on port 11000 when the form loads,
' then starts a background thread that reads UTF-8 messages of the form "Kind|text". "Chat"
' payloads are marshalled to the UI thread with BeginInvoke and shown in the list box, while
' "Exit" or a closed connection ends the reader. The send button and the closing handler write on
' the same socket, guarded by the shared IsConnected flag.
Option Explicit On
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SocketClient
Partial Public Class frmClient

    Dim cliSocket As Socket
    ''' <summary>
    ''' Set true only after a successful connect, and cleared by the reader thread when the peer
    ''' sends "Exit" or the connection drops.
    ''' </summary>
    Dim IsConnected As Boolean = False
    Dim myThread As Thread

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim iep As New IPEndPoint(IPAddress.Parse("127.0.0.1"), 11000)
        cliSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            cliSocket.Connect(iep)
            ListBox1.Items.Add("连接服务端成功!")
            IsConnected = True

            myThread = New Thread(AddressOf ReciveMsg)
            myThread.IsBackground = True
            myThread.Start()

        Catch ex As Exception
            ListBox1.Items.Add(ex.Message)
        End Try

    End Sub

    Public Sub ReciveMsg()

        ' Holds 1025 bytes because VB array bounds are inclusive; each Receive overwrites it, and
        ' each read is decoded as one whole message.
        Dim bytes(1024) As Byte
        Dim data As String = String.Empty

        While True

            Dim d As Integer
            Try
                d = cliSocket.Receive(bytes)
            Catch ex As SocketException
                d = 0
            End Try
            ' Zero bytes means the server closed the connection; a reset counts the same.
            If d = 0 Then
                IsConnected = False
                cliSocket.Close()
                Exit Sub
            End If
            Dim ss() As String
            data = Encoding.UTF8.GetString(bytes, 0, d)

            ' The limit of 2 keeps any later "|" inside the payload, so "Chat|a|b" gives "Chat"
            ' and "a|b".
            ss = data.Trim.Split(New Char() {"|"c}, 2)

            Select Case ss(0)

                Case "Exit"

                    IsConnected = False

                    ' The payload travels as AddInfo's sender argument, which is why AddInfo
                    ' prints sender.ToString.
                    Me.BeginInvoke(New EventHandler(AddressOf AddInfo), New Object() {ss(1), Nothing})

                    cliSocket.Shutdown(SocketShutdown.Both)
                    cliSocket.Close()
                    Exit Sub

                Case "Chat"
                    Me.BeginInvoke(New EventHandler(AddressOf AddInfo), New Object() {ss(1), Nothing})

            End Select
        End While

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        If Not IsConnected Then Return '未连接服务端
        Dim sendbytes() As Byte
        sendbytes = Encoding.UTF8.GetBytes("Chat|" + TextBox1.Text)
        cliSocket.Send(sendbytes)
        ListBox1.Items.Add("本地信息: " + TextBox1.Text)
        TextBox1.Text = ""

    End Sub

    Public Sub AddInfo(ByVal sender As Object, ByVal e As EventArgs)
        ListBox1.Items.Add("远程信息: " + sender.ToString)
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If (IsConnected) Then
            Dim sendbytes() As Byte
            ' The text after "Exit|" carries this window's handle value so the exit message
            ' identifies this client.
            sendbytes = Encoding.UTF8.GetBytes("Exit|客户端退出: " + MyBase.Handle.ToString)
            cliSocket.Send(sendbytes)
            ' The reader is a background thread, so a Receive that Abort cannot interrupt does not
            ' keep the process running.
            myThread.Abort()
        End If

    End Sub
End Class
End Namespace
