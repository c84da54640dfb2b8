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

        private byte[] requestBuffer = null;
        private int received = 0;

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
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
            {
                policyBuffer = new byte[fs.Length];
                fs.Read(policyBuffer, 0, policyBuffer.Length);
            }
            try
            {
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
            requestBuffer = new byte[policyRequestString.Length];
            received = 0;
            try
            {
                clientSocket.BeginReceive(requestBuffer, 0, policyRequestString.Length,
                    SocketFlags.None, new AsyncCallback(OnReceive), clientSocket);
            }
            catch (SocketException)
            {
                clientSocket.Close();
            }

            listener.BeginAccept(new AsyncCallback(OnClientConnect), null);
        }
        //跨域数据接收
        private void OnReceive(IAsyncResult result)
        {
            Socket clientSocket = result.AsyncState as Socket;
            bool flag;
            string requestString;
            try
            {
                received += clientSocket.EndReceive(result);
                flag = received >= policyRequestString.Length;
                if (!flag)
                {
                    clientSocket.BeginReceive(requestBuffer, received, policyRequestString.Length - received,
                        SocketFlags.None, new AsyncCallback(OnReceive), clientSocket);
                    return;
                }
                requestString = Encoding.UTF8.GetString(requestBuffer, 0, received);
                if (StringComparer.InvariantCultureIgnoreCase.Compare(requestString, policyRequestString) != 0)
                {
                    clientSocket.Close();
                    return;
                }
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
                clientSocket.Close();
            }
        }

        private void ResultCallback(object result)
        {
        }
    }
}
