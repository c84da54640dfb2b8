/*
 * Holds one message (class byte, flag byte, payload and its socket) and turns it into a binary
 * frame and back. BinaryWriter lays the frame out as the class byte, the flag byte, a four-byte
 * little-endian Int32 length, then the payload. A 3-byte payload therefore gives a 9-byte frame.
 * ToBytes and FromBytes must keep this field order in step, and the socket is never part of the
 * frame.
 */
using System;
using System.Net.Sockets;
using System.IO;

namespace SocketServer
{
    public class Message
    {
        private Socket _clientSocket;
        public Socket clientSocket
        {
            get { return _clientSocket; }
            set { _clientSocket = value; }
        }
        private byte[] _Content;
        public byte[] Content
        {
            get { return _Content; }
            set { _Content = value; }
        }
        private int _Size;
        public int Size
        {
            get { return _Size; }
            set { _Size = value; }
        }
        private byte _flag;
        public byte Flag
        {
            get { return _flag; }
            set { _flag = value; }
        }
        private byte _class;
        public byte Class
        {
            get { return _class; }
            set { _class = value; }
        }

        public Message()
        { }
        public Message(byte @class, byte flag, byte[] content, Socket clientSocket)
        {
            this.Class = @class;
            this.Flag = flag;
            // Size is taken from the array length, so a null content throws NullReferenceException
            // here.
            this.Size = content.Length;
            this.Content = content;
            this.clientSocket = clientSocket;
        }
        /// <summary>    
        /// 序列化消息对象
        /// </summary>   
        /// <returns></returns> 
        public byte[] ToBytes()
        {
            ///流缓冲区，程序刚执行时，标记总归0。    每次写入、读取一个字节后，标记会自动后移一个字节。
            using (MemoryStream ms = new MemoryStream())
            {
                BinaryWriter bw = new BinaryWriter(ms);
                bw.Write(Class);
                bw.Write(Flag);
                bw.Write(Size);
                // With a zero size only the 6 header bytes are written.
                if (Size > 0)
                {
                    bw.Write(Content);
                }
                // The bytes are copied out of the memory stream before the writer is closed.
                byte[] result = ms.ToArray();
                bw.Close();
                return result;
            }
        }

        /// <summary>     
        /// 反序列化消息对象   
        /// </summary>    
        /// <param name="Buffer"></param>
        /// <returns></returns> 
        public static Message FromBytes(byte[] Buffer)
        {
            Message message = new Message();
            using (MemoryStream ms = new MemoryStream(Buffer))
            {
                BinaryReader br = new BinaryReader(ms);
                message.Class = br.ReadByte();
                message.Flag = br.ReadByte();
                // The payload length comes from the frame itself, and a buffer shorter than 6
                // bytes makes these reads throw EndOfStreamException.
                message.Size= br.ReadInt32();
                if (message.Size > 0)
                {
                    // ReadBytes returns fewer than Size bytes if the buffer ends early; when Size
                    // is zero or negative, Content stays null.
                    message.Content = br.ReadBytes(message.Size);
                }
                br.Close();
            }
            return message;
        }
    }
}
