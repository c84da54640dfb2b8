Imports System.Text
Imports System.Threading

'示例：ServerControler 与连到它的 ClientControler 互发消息
'用法: mono Example.exe [--port 端口] 单词...
Module Example

    Private server As SocketServer.ServerControler
    Private client As SocketClient.ClientControler
    ''' <summary>
    ''' Set once in Main before the client exists, then read by ClientSide as it sends.
    ''' </summary>
    Private words As String()

    '服务端收到的消息逐条打印，并用 SendMessage 回复
    Class ServerSide
        Implements SocketServer.ServerEvent

        Public Sub gotData(ByVal data As Object) Implements SocketServer.ServerEvent.gotData
            Dim sm As SocketServer.ServerMessage = CType(data, SocketServer.ServerMessage)
            Dim m As SocketServer.Message = Nothing
            ' One gotData can bring several complete frames or none, so every frame the stream can
            ' give is answered.
            While sm.Stream.Read(m)
                Dim text As String = Encoding.UTF8.GetString(m.Content)
                Console.WriteLine("服务端收到: " + text)
                ' The reply keeps the request's class and flag and puts a prefix in front of the
                ' text, so 你好 comes back as 回复: 你好.
                server.SendMessage("回复: " + text, sm, m.Class, m.Flag)
            End While
        End Sub

        Public Sub userEnter(ByVal data As Object) Implements SocketServer.ServerEvent.userEnter
        End Sub

        Public Sub delUser(ByVal data As Object) Implements SocketServer.ServerEvent.delUser
        End Sub

        Public Sub Onsend(ByVal data As Object) Implements SocketServer.ServerEvent.Onsend
        End Sub
    End Class

    '客户端连上后逐个发出单词，收到上一个的回复再发下一个，并打印收到的回复
    Class ClientSide
        Implements SocketClient.IProcessor

        Private sent As Integer = 0

        Private Sub SendNext()
            ' After the last word, later replies send nothing; with no words, the client only
            ' connects.
            If sent = words.Length Then Return
            ' Every word goes out as class 1, flag 0.
            client.SendData(New SocketClient.Message(1, 0, Encoding.UTF8.GetBytes(words(sent))))
            sent += 1
        End Sub

        Public Sub connetData(ByVal conData As Object) Implements SocketClient.IProcessor.connetData
            Console.WriteLine("客户端连接: " + conData.ToString())
            ' A failed connect prints False and sends nothing.
            If CBool(conData) Then SendNext()
        End Sub

        Public Sub ProcessData(ByVal receivedData As Object) Implements SocketClient.IProcessor.ProcessData
            Console.WriteLine("客户端收到: " + Encoding.UTF8.GetString(CType(receivedData, SocketClient.Message).Content))
            ' Each reply triggers the next word, so only one request is out at a time.
            SendNext()
        End Sub

        Public Sub OnError(ByVal errData As Object) Implements SocketClient.IProcessor.OnError
            Console.WriteLine("客户端错误: " + errData.ToString())
        End Sub
    End Class

    Sub Main(ByVal args As String())
        Dim port As Integer = 4502
        words = args
        ' --port must come first; otherwise every argument counts as a word and the port stays
        ' 4502.
        If args.Length >= 2 AndAlso args(0) = "--port" Then
            port = Integer.Parse(args(1))
            words = args.Skip(2).ToArray()
        End If

        '回调经这个同步上下文投递到线程池
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
        server = New SocketServer.ServerControler(New ServerSide(), port)
        server.StartupSocketServer()
        Thread.Sleep(500) '等服务端开始监听
        ' Building the client starts its connect, and from then on ClientSide drives the whole
        ' exchange from callbacks.
        client = New SocketClient.ClientControler("localhost", port, New ClientSide())

        Console.WriteLine("按回车键结束")
        ' Main blocks here while the exchange runs on pool threads; Enter ends it, and the client
        ' is closed before the server stops.
        Console.ReadLine()
        client.Close()
        server.StopServer()
    End Sub
End Module
