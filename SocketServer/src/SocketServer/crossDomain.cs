/*
 * Serves a policy file on TCP port 943. StartupPolicyServer loads clientaccesspolicy.xml from the
 * startup folder and starts accepting connections. Each connection reads exactly as many bytes as
 * the request string has, across several receives if needed, and compares them case-insensitively
 * with that string. On a match it sends the whole file and then closes the socket. A mismatch, an
 * early disconnect or a SocketException just closes the connection.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using System.IO;

namespace SocketServer
{
    class crossDomain
    {
        private Socket listener = null;

        private byte[] policyBuffer = null;

        //每个连接各自的接收字节流与已收字节数
        private class PolicyRequest
        {
            public Socket Socket;
            public byte[] Buffer;
            public int Received;
        }

        private readonly string policyRequestString = "<policy-file-request/>";

        private bool flag = false;
        //开启跨域服务器的标识
        public crossDomain()
        {
            flag = true;
        }

        //启动跨域服务器
        internal void StartupPolicyServer()
        {
            //读取文件放入字节流数组
            string path = Path.Combine(Application.StartupPath, "clientaccesspolicy.xml");
            // The file is loaded once into policyBuffer, and that same array is sent to every
            // client.
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
            {
                policyBuffer = new byte[fs.Length];
                fs.Read(policyBuffer, 0, policyBuffer.Length);
            }
            try
            {
                // Bind or listen failures, for example port 943 already in use, are swallowed,
                // leaving the main server running without the policy listener.
                listener = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                listener.Bind(new IPEndPoint(IPAddress.Any, 943));
                listener.Listen(100);
                listener.BeginAccept(new AsyncCallback(OnClientConnect), null);
            }
            catch { }
        }

        //跨域服务器的启动监听
        private void OnClientConnect(IAsyncResult result)
        {
            if (!flag)
            {
                listener.BeginAccept(new AsyncCallback(OnClientConnect), null);
                return;
            }
            Socket clientSocket = null;
            try
            {
                clientSocket = listener.EndAccept(result);
            }
            catch (SocketException)
            { return; }
            ///初始化与请求字符串等长的接收字节流
            PolicyRequest request = new PolicyRequest();
            request.Socket = clientSocket;
            // The request is 22 ASCII characters, one byte each, so exactly 22 bytes are read and
            // anything a client sends after them stays unread.
            request.Buffer = new byte[policyRequestString.Length];
            try
            {
                clientSocket.BeginReceive(request.Buffer, 0, policyRequestString.Length,
                    SocketFlags.None, new AsyncCallback(OnReceive), request);
            }
            catch (SocketException)
            {
                clientSocket.Close();
            }

            // Accepting is re-armed even when starting the receive failed.
            listener.BeginAccept(new AsyncCallback(OnClientConnect), null);
        }
        //跨域数据接收
        private void OnReceive(IAsyncResult result)
        {
            PolicyRequest request = result.AsyncState as PolicyRequest;
            Socket clientSocket = request.Socket;
            try
            {
                int count = clientSocket.EndReceive(result);
                //对方在请求收完之前断开
                if (count == 0)
                {
                    clientSocket.Close();
                    return;
                }
                // If the first receive returns 10 of 22 bytes, the next receive writes at offset
                // 10 and asks for the remaining 12.
                request.Received += count;
                if (request.Received < policyRequestString.Length)
                {
                    clientSocket.BeginReceive(request.Buffer, request.Received, policyRequestString.Length - request.Received,
                        SocketFlags.None, new AsyncCallback(OnReceive), request);
                    return;
                }
                // The request is decoded only after all expected bytes have arrived.
                string requestString = Encoding.UTF8.GetString(request.Buffer, 0, request.Received);
                if (StringComparer.InvariantCultureIgnoreCase.Compare(requestString, policyRequestString) != 0)
                {
                    clientSocket.Close();
                    return;
                }
                // policyBuffer is never modified after loading, so concurrent sends can share it.
                clientSocket.BeginSend(policyBuffer, 0, policyBuffer.Length,
                    SocketFlags.None, new AsyncCallback(OnSend), clientSocket);
            }
            catch (SocketException)
            {
                clientSocket.Close();
            }
        }

        //跨域数据发送
        private void OnSend(IAsyncResult result)
        {
            Socket clientSocket = result.AsyncState as Socket;
            try
            {
                clientSocket.EndSend(result);
            }
            finally
            {
                // The socket is closed whether or not EndSend succeeds.
                clientSocket.Close();
            }
        }

        private void ResultCallback(object result)
        {
        }
    }
}
