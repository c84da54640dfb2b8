/*
 * Connects a TCP socket asynchronously to the host and port given at construction, then reuses the
 * same SocketAsyncEventArgs for a continuous receive loop. Received bytes go into a MessageStream,
 * which splits them into Message objects. Each complete message, the connection result and every
 * error are posted to the IProcessor through the SynchronizationContext captured in the
 * constructor, so the processor's methods run on that context and not on socket I/O threads.
 * SendData serializes a Message and sends it with a new args object per call.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
namespace SocketClient
{
    //******************SocketControler 处理程序**************************
    public class ClientControler
    {
        SynchronizationContext ui;          //建立同步text
        Socket socket;                      //建立Socket
        /// <summary>
        /// Keeps bytes across receives, since one receive may hold part of a message or several
        /// messages at once.
        /// </summary>
        MessageStream stream;               
        IProcessor Client = null;  //接口

        public bool IsConnected
        {
            get
            {
                return socket.Connected;
            }
        }

        public ClientControler(string SvIP, int Sport, IProcessor client)//构造函数
        {
            
            ui = SynchronizationContext.Current;//将同步text设为当前
            Client = client;                    
            socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);//创建TCP连接的socket
            stream = new MessageStream();//创建新的信息流

            // This same args object is later used for receiving, after OnSocketConnectCompleted
            // swaps its handler and gives it a buffer.
            SocketAsyncEventArgs connectArgs = new SocketAsyncEventArgs();  //创建asp事件
            connectArgs.RemoteEndPoint = new DnsEndPoint(SvIP, Sport);      //将asp的远程节点设置为server
            connectArgs.Completed += new EventHandler<SocketAsyncEventArgs>(OnSocketConnectCompleted);//asp的回调函数，当asp完成时会触发回调函数
            socket.ConnectAsync(connectArgs);//连接socket
        }

        void OnSocketConnectCompleted(object sender, SocketAsyncEventArgs e)//asp的回调函数
        {
            Byte[] buffer = new Byte[1024];//创建字符数组
            try
            {
                // The 1024-byte buffer limits each receive, so longer messages arrive over several
                // receives and are joined in stream.
                e.SetBuffer(buffer, 0, buffer.Length);  //字符缓冲区设为该字符数组
                // The handler is swapped before ReceiveAsync so that the receive's completion goes
                // to OnSocketReceiveCompleted and not back into this method.
                e.Completed -= OnSocketConnectCompleted;//移除asp回调函数
                e.Completed += new EventHandler<SocketAsyncEventArgs>(OnSocketReceiveCompleted);//加入onsocket...回调函数
                socket.ReceiveAsync(e);//异步接收包
                // Passes the boolean socket.Connected to the processor as the connection result.
                ui.Post(Client.connetData, socket.Connected);           //建立链接
            }
            catch (SocketException)
            {
            }
        }

        void OnSocketReceiveCompleted(object sender, SocketAsyncEventArgs e)//异步接收包回调函数
        {
            try
            {
                // Only BytesTransferred bytes starting at Offset are new; the rest of e.Buffer may
                // still hold data from an earlier receive.
                stream.Write(e.Buffer, e.Offset, e.BytesTransferred);//写入数据
                Message msg = null;
                //定义消息类
                while (stream.Read(out msg))//读取数据
                {
                    // The loop takes out every complete message; Read returns false when what
                    // remains is a partial message, which stays buffered until the next receive.
                    ui.Post(Client.ProcessData, msg);//消息处理
                }
            }
            catch (Exception ex)
            {
                // An InvalidDataException from a bad length field ends up here after the stream
                // has already dropped its buffered bytes.
                ui.Post(Client.OnError, ex.Message);    //错误处理
            }
            // Starts the next receive with the same args, keeping exactly one receive pending at a
            // time; a receive of no bytes means the socket is closed, so none follows it.
            if (e.BytesTransferred > 0) socket.ReceiveAsync(e);
            
        }


        public void Close()     //关闭socket
        {
            socket.Close(10);               
        }

        public void SendData(Message msg)   //发送数据
        {
            if (socket.Connected)
            {
                SocketAsyncEventArgs sockSend = new SocketAsyncEventArgs();     //建立新的asp
                sockSend.RemoteEndPoint = socket.RemoteEndPoint;                //设置目标为当前链接点

                // ToBytes gives the 6-byte header followed by the content, the same layout
                // MessageStream parses.
                byte[] buffer = msg.ToBytes();                                  //将信息转化为byte数组

                sockSend.SetBuffer(buffer, 0, buffer.Length);
                socket.SendAsync(sockSend);                                     //发送socket
            }
            else
            {
                string error = "不能连接到服务器";
                socket.Close();
                ui.Post(Client.OnError, error);
            }

        }

        

    }
}
