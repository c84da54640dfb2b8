/*
 * Runs a TCP server on a port chosen by the caller. The constructor also starts the crossDomain
 * policy listener and captures the caller's SynchronizationContext, and StartupSocketServer begins
 * listening on a background thread. Each accepted socket is wrapped in a ServerMessage, whose
 * receive buffer is appended to its MessageStream. Connects, received data, disconnects and most
 * sends are reported by posting to the matching ServerEvent method through the captured context.
 * Outgoing text or Message objects are framed with Message.ToBytes, and the socket errors listed
 * in CatchWithSocketError close the socket and post delUser.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SocketServer
{
    /// <summary>
    /// 服务器类
    /// </summary>
    public class ServerControler
    {
        #region 成员变量
        ///connectDone标识连线
        private System.Threading.ManualResetEvent connectDone = new ManualResetEvent(false);
        ///Socket监听对象
        private Socket listener;
        ///服务端监听端口
        private int Sport;

        ///服务器登录后UI反馈接口
        private ServerEvent uiDisPlay;
        ///记录调用线程的ui变量
        private SynchronizationContext ui;

        ///线程委托变量
        private Thread t;
        #endregion


        #region 构造函数
        /// <summary>
        /// 保存调用线程的ui
        /// 加载绑定UI线程
        /// </summary>
        /// <param name="ud">绑定UI线程</param>
        public ServerControler(ServerEvent ud, int SP)
        {
            // A missing policy file is read outside the policy server's try, so it makes this
            // constructor throw.
            crossDomain cross = new crossDomain();
            cross.StartupPolicyServer();
            uiDisPlay = ud;
            Sport = SP;
            // SynchronizationContext.Current is null on a thread without a context, and every
            // later ui.Post would then throw, so construct this on the UI thread.
            ui = SynchronizationContext.Current;
        }
        #endregion

        #region 服务器监听

        /// <summary>
        /// 开启服务器监听
        /// </summary>
        public void StartupSocketServer()
        {
            t = new Thread(runServer);
            //保证应用程序关闭时线程也会关闭
            t.IsBackground = true;
            t.Start();
        }
        /// <summary>
        /// 关闭服务器监听
        /// </summary>
        public void StopServer()
        {
            // Requires that runServer has already created the listener. Closing it makes the
            // pending EndAccept throw ObjectDisposedException, which OnConnectRequest treats as
            // the end of accepting.
            listener.Close();
        }
        private void runServer()
        {
            //初始化监听变量
            listener = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            //绑定监听端口
            listener.Bind(new IPEndPoint(IPAddress.Any, Sport));
            // BeginAccept returns at once, so this thread ends right away and accepting goes on in
            // thread-pool callbacks.
            listener.Listen(100);
            listener.BeginAccept(new AsyncCallback(OnConnectRequest), listener);
        }
        #endregion


        #region 连线处理
        /// <summary>
        /// 监听返回连线注入回调
        /// </summary>
        /// <param name="ar">监听socket</param>
        public void OnConnectRequest(IAsyncResult ar)
        {
            // The listener was passed as the async state. Accepting is re-armed only after the new
            // client is set up, so connections are handled one after another.
            Socket session = (Socket)ar.AsyncState;
            Socket clientSock;
            try { clientSock = session.EndAccept(ar); }
            catch (ObjectDisposedException) { return; } //监听已关闭
            ///开始连线 配置
            NewConnection(clientSock);
            session.BeginAccept(new AsyncCallback(OnConnectRequest), session);
        }
        /// <summary>
        /// 配置新客户端
        /// </summary>
        /// <param name="clientSock">连接新客户端的socket实例</param>
        public void NewConnection(Socket clientSock)
        {
            // Each client gets its own ServerMessage, which is the buffer, the accumulated stream
            // and the state object for every later callback on this socket.
            ServerMessage clientMessage = new ServerMessage();
            clientMessage.Socket = clientSock;
            SetupRecieveCallback(clientMessage);
            ///开始UI线程事件，即用户登录
            ui.Post(new SendOrPostCallback(uiDisPlay.userEnter), clientMessage);
        }
        #endregion



        #region 数据接收处理

        /// <summary>
        /// 设定数据接收响应
        /// </summary>
        /// <param name="clientMessage">该客户端自己的消息队列</param>
        public void SetupRecieveCallback(ServerMessage clientMessage)
        {
            AsyncCallback recieveData = new AsyncCallback(OnRecievedData);
            SocketError socketerror;
            // The out SocketError overload reports an immediate failure in socketerror instead of
            // throwing.
            clientMessage.Socket.BeginReceive(clientMessage.Buffer, 0, clientMessage.Buffer.Length, SocketFlags.None, out socketerror, recieveData, clientMessage);

            //异常捕获
            CatchWithSocketError(socketerror, clientMessage);
        }

        public void OnRecievedData(IAsyncResult ar)
        {
            ServerMessage clientMessage = (ServerMessage)ar.AsyncState;
            Socket client = clientMessage.Socket;

            //接受数据的实际字节数
            SocketError socketerror;
            // This also returns its error as a code; zero bytes with no error means the peer
            // closed its side.
            int BytesRead = client.EndReceive(ar, out socketerror);
            //异常捕获，已关闭的连接到此为止
            if (CatchWithSocketError(socketerror, clientMessage)) return;
            if (BytesRead > 0)
            {
                // Only BytesRead bytes are appended. The shared Buffer must be copied out before
                // SetupRecieveCallback reuses it, which is why the next receive is started last.
                clientMessage.Stream.Write(clientMessage.Buffer, 0, BytesRead);
                ///开始UI线程事件，即数据接收处理
                ui.Post(new SendOrPostCallback(uiDisPlay.gotData), clientMessage);
                ///继续一次异步调用
                SetupRecieveCallback(clientMessage);
            }
            else
            {
                ///开始UI线程事件，断开客户端链接
                ui.Post(new SendOrPostCallback(uiDisPlay.delUser), clientMessage);
                // delUser is posted before shutdown and close, so the UI handler may run after the
                // socket is closed.
                client.Shutdown(SocketShutdown.Both);
                client.Close();
            }
        }
        #endregion





        #region 异步Socket异常处理

        /// <summary>
        /// 异步Socket异常处理
        /// </summary>
        private void CatchWithSocketError(SocketError error, Socket client)
        {
            //catch socket error
            if (error == SocketError.Disconnecting || 
                error == SocketError.Fault || 
                error == SocketError.IsConnected || 
                error == SocketError.SocketError)
            {
                // This overload posts the bare Socket to delUser, while the ServerMessage overload
                // posts the ServerMessage, so delUser receives either type.
                client.Close();
                ui.Post(new SendOrPostCallback(uiDisPlay.delUser), client);
            }

            // Errors outside these eight, such as ConnectionReset or Success, fall through without
            // closing anything.
            if (error == SocketError.MessageSize || 
                error == SocketError.NotConnected || 
                error == SocketError.ProcessLimit || 
                error == SocketError.TooManyOpenSockets)
            {
                client.Close();
                ui.Post(new SendOrPostCallback(uiDisPlay.delUser), client);
            }
        }
        /// <summary>
        /// 异步Socket异常处理
        /// </summary>
        private bool CatchWithSocketError(SocketError error, ServerMessage client)
        {
            //catch socket error
            if (error == SocketError.Disconnecting ||
                error == SocketError.Fault ||
                error == SocketError.IsConnected ||
                error == SocketError.SocketError)
            {
                client.Socket.Close();
                ui.Post(new SendOrPostCallback(uiDisPlay.delUser), client);
                return true;
            }

            if (error == SocketError.MessageSize ||
                error == SocketError.NotConnected ||
                error == SocketError.ProcessLimit ||
                error == SocketError.TooManyOpenSockets)
            {
                client.Socket.Close();
                ui.Post(new SendOrPostCallback(uiDisPlay.delUser), client);
                return true;
            }
            // True only after closing, which tells OnRecievedData to stop instead of starting
            // another receive.
            return false;
        }
        #endregion

        /// <summary>
        /// 用utf8转换成字节流的方式发送消息
        /// </summary>
        /// <param name="data">消息对象</param>
        /// <param name="client"></param>
        public void SendMessage(string data, ServerMessage client, byte messClass, byte flag)
        {
            //catch exception occured by send message on none-connected socket
            if (client.Socket.Connected)
            {
                SocketError socketerror;
                // The text is UTF-8 encoded and framed, so "hi" becomes 2 payload bytes and an
                // 8-byte frame.
                byte[] szData = System.Text.Encoding.UTF8.GetBytes(data);

                Message message = new Message(messClass, flag, szData, client.Socket);
                
                szData = message.ToBytes();

                // Onsend gets the ServerMessage here, while the Socket overload passes a formatted
                // text line, so Onsend must handle both.
                ui.Post(new SendOrPostCallback(uiDisPlay.Onsend), client);
                // Passing the ServerMessage as state sends OnDataSent down its ServerMessage
                // branch.
                client.Socket.BeginSend(szData, 0, szData.Length, SocketFlags.None, out socketerror, new AsyncCallback(OnDataSent), client);
                CatchWithSocketError(socketerror, client);
            }
            else
            {
                HandleException(client);
            }
        }
        public void SendMessage(Message message,Socket client)
        {
            // When the socket is not connected, this overload sends nothing and posts nothing.
            if (client.Connected)
            {
                SocketError socketerror;
                byte[] szData = message.ToBytes();

                // The content is decoded only to build the log line posted to Onsend.
                string text = System.Text.Encoding.UTF8.GetString(message.Content, 0, message.Size);
                ui.Post(new SendOrPostCallback(uiDisPlay.Onsend), "服务端=>客户端["+client.RemoteEndPoint.ToString()+"]:"+text);

                client.BeginSend(szData, 0, szData.Length, SocketFlags.None, out socketerror, new AsyncCallback(OnDataSent), client);
                CatchWithSocketError(socketerror, client);
            }
        }
        public void SendMessage(Message message, ServerMessage client)
        {
            if (client.Socket.Connected)
            {
                SocketError socketerror;
                byte[] szData = message.ToBytes();

                // Unlike the other overloads, this one does not post Onsend.
                client.Socket.BeginSend(szData, 0, szData.Length, SocketFlags.None, out socketerror, new AsyncCallback(OnDataSent), client);
                CatchWithSocketError(socketerror, client);
            }
            else
            {
                HandleException(client);
            }
        }

        /// <summary>
        /// 发送数据回调
        /// </summary>
        private void OnDataSent(IAsyncResult async)
        {
            SocketError socketerror;
            // The state is a ServerMessage or a bare Socket, depending on which SendMessage
            // started the send, and the as-cast picks the matching error handler.
            ServerMessage stateobject = async.AsyncState as ServerMessage;
            if (stateobject != null)
            {
                stateobject.Socket.EndSend(async, out socketerror);
                CatchWithSocketError(socketerror, stateobject);
            }
            else
            {
                Socket client = (Socket)async.AsyncState;
                client.EndSend(async, out socketerror);
                CatchWithSocketError(socketerror, client);
            }
        }

        /// <summary>
        /// 异常消息的处理
        /// </summary>
        /// <param name="c">当前会话的消息队列</param>
        private void HandleException(ServerMessage c)
        {
            // Used by the send paths when Connected is already false.
            c.Socket.Close();
            ui.Post(new SendOrPostCallback(uiDisPlay.delUser), c);
        }
    }
}
