/*
 * Per-client state shared by every receive and send callback of one connection. It holds the
 * socket, a receive buffer and MessageStream both created on first access, and identity fields
 * this code only stores.
 */
using System;
using System.Net.Sockets;

namespace SocketServer
{
    public class ServerMessage
    {
        private byte[] _buffer;
        public byte[] Buffer
        {
            get
            {
                // Created on first access and then kept, so every receive on this connection fills
                // the same 1024-byte array.
                if (_buffer == null)
                    _buffer = new byte[1024];
                return _buffer;
            }
        }

        private MessageStream stream;
        public MessageStream Stream
        {
            get
            {
                if (stream == null)
                {
                    stream = new MessageStream();
                }
                return stream;
            }
        }

        private Socket _socket;
        public Socket Socket
        {
            get { return _socket; }
            set { _socket = value; }

        }

        private string _userGuid;
        public string userGuid
        {
            get { return _userGuid; }
            set { _userGuid = value; }
        }

        private string _UserId;
        public string UserId
        {
            get { return _UserId; }
            set { _UserId = value; }
        }

        private int _PersonId;
        public int PersonId
        {
            get { return _PersonId; }
            set { _PersonId = value; }
        }
    }
}
