/*
 * Buffers a TCP byte stream and splits it into Message frames: a class byte, a flag byte, a
 * little-endian 32-bit size, then that many content bytes. Write appends incoming bytes and grows
 * the buffer when needed. Read parses from the start of the buffer on every call; once a whole
 * frame is present it returns it, and Remove shifts the remaining bytes to the front. The private
 * readers share the position cursor, which Read resets to 0 each time. Message writes the same
 * layout with BinaryWriter. IProcessor is the set of callbacks the controller posts to.
 */
using System;
using System.Linq;
using System.IO;
using System.Net.Sockets;

namespace SocketClient
{
    /*
     * MessageStream 类，由于tcp具有拆包粘包特性，
     * 故用buffer暂时存储数据流，当数据足够拼成消息时，解析为Message类的对象
     * 之后提取信息
    */
    public class MessageStream
    {
        private byte[] buffer; // 缓冲区——暂存接收到的数据
        /// <summary>
        /// Read cursor used only while Read parses; it restarts at 0 on each Read because frames
        /// already taken are removed from the front.
        /// </summary>
        private int position; // 指针位置
        /// <summary>
        /// Valid bytes run from index 0 to length; Write and Remove zero everything from length up
        /// to capacity.
        /// </summary>
        private int length; // 缓冲区有效数据长度
        private int capacity; // 缓冲区容量

        const int minsize = 256; // 缓冲区最小空间
        const int MinMessageLength = 6; // 最小消息长度

        public MessageStream() // 构造函数
        {
            buffer = new byte[0];
            position = 0;
            length = 0;
            capacity = 0;
        }

        #region BinaryReader

        // 读取单个字节
        private byte ReadByte()
        {
            // Returns 0 past the valid data instead of throwing; Read calls it only after checking
            // that at least 6 bytes exist.
            if (position >= length) return 0;
            else return buffer[position++];
        }

        // 读取整型数据
        private int ReadInt()
        {
            // position advances before the bounds check. Example: with length 5 and position 2,
            // nextPosition is 6 > 5, so position is clamped to 5 and -1 is returned.
            int nextPosition = position += 4;
            if (nextPosition > length)
            {
                position = length;
                return (-1);
            }

            // Little-endian assembly: the bytes 0x10, 0x00, 0x00, 0x00 give 16, which matches
            // BinaryWriter.Write(int) in ToBytes.
            return (buffer[nextPosition - 4] |
                        buffer[nextPosition - 3] << 8 |
                        buffer[nextPosition - 2] << 16 |
                        buffer[nextPosition - 1] << 24);
        }

        // 读取byte数组，需要长度int32
        private byte[] ReadBytes(int count)
        {
            // Returns at most the bytes available, so the result can be shorter than count; it is
            // null when nothing is left.
            int readcount = length - position;

            if (readcount > count) readcount = count;
            if (readcount <= 0) return null;

            byte[] result = new byte[readcount];
            // A byte loop handles short copies and BlockCopy handles longer ones; both produce the
            // same bytes.
            if (readcount > 8)
                System.Buffer.BlockCopy(buffer, position, result, 0, readcount);
            else for (int i = readcount - 1; i >= 0; i--)
                    result[i] = buffer[position + i];

            position = position + readcount;
            return result;
        }
        #endregion

        // 读取数据
        public bool Read(out Message message)
        {
            message = null;
            position = 0;
            // Fewer than 6 bytes cannot hold the header, so nothing is parsed until more arrive.
            if (length >= MinMessageLength)
            {
                message = new Message();
                message.Class = ReadByte();
                message.Flag = ReadByte();
                message.Size = ReadInt();

                // A negative size, for example any whose top byte is 0x80 or higher, drops all
                // buffered bytes and then throws, so later parsing starts from newly received
                // data.
                if (message.Size < 0) // 长度无效，丢弃缓冲区数据
                {
                    message = null;
                    Remove(length);
                    throw new InvalidDataException("消息长度无效");
                }

                // Example: with length 20 and Size 10, position is 6 after the header and 10 <=
                // 14, so the frame is complete and Remove(16) leaves 4 bytes at the front for the
                // next Read.
                if (message.Size == 0 || message.Size <= length - position) // 接收完整
                {
                    if (message.Size > 0)
                        message.Content = ReadBytes(message.Size);
                    Remove(message.Size + MinMessageLength);
                    return true;

                }
                else { message = null; return false; } // 接收不完整,不移动指针
            }
            else
                return false;
        }

        #region 写入数据
        // 确保缓冲区容量足够
        private void EnsureCapacity(int value)
        {
            int newCapacity;
            // Growth example: capacity 0 and value 100 give 256; capacity 256 and value 300 give
            // 512 because doubling exceeds 300; capacity 256 and value 1000 give 1000.
            if (value > capacity)
            {
                // 容量分配大小：大于256则按所需容量分配，否则按256字节分配；
                // 如果容量小于两倍当前容量则按双倍分配
                newCapacity = value;
                if (newCapacity < minsize) newCapacity = minsize;
                if (newCapacity < (capacity * 2)) newCapacity = (capacity * 2);
                
                byte[] newBuffer = new byte[newCapacity];
                // 将原有数据拷贝到新的缓冲区
                if( length > 0) System.Buffer.BlockCopy(buffer, 0, newBuffer, 0, length);

                buffer = newBuffer;
                capacity = newCapacity;
            }
        }

        public void Write(byte[] inbuffer, int offset, int count)
        {
            // inbuffer接收是inbuffer.Length>=offset,count

            if ((inbuffer.Length - offset) < count) count = inbuffer.Length - offset;
            // count has already been trimmed to the bytes inbuffer holds after offset, so the
            // capacity is grown to exactly the new total before copying.
            EnsureCapacity(length + count);

            // 由于buffer的缓冲空间是按容量分配的，多余的部分可能是旧数据，需要设置为空，
            // 以免返回时多传递数据
            System.Array.Clear(buffer, length, capacity - length);

            System.Buffer.BlockCopy(inbuffer, offset, buffer, length, count);
            length = length + count;
        }
        #endregion

        // 从缓冲区开头去除count个数据
        private void Remove(int count)
        {
            if (length >= count)
            {
                // Moves the trailing bytes to index 0 so that the next frame always starts where
                // Read begins parsing.
                System.Buffer.BlockCopy(buffer, count, buffer, 0, (length - count));
                length = length - count;
                System.Array.Clear(buffer, length, capacity - length);
            }
            else
            {
                // Asking to remove more than length empties the buffer completely.
                length = 0;
                System.Array.Clear(buffer, 0, capacity);
            }
        }
    }//#MessageStream


    //***********************message相关类*************************
    // Message格式：后面依次写入
    // 1字节（byte）消息类别
    // 1字节（byte）消息内容标志
    // 4字节（int） 消息内容长度（0时无内容）
    // n字节（n为消息内容长度） 消息内容

    public class Message
    {
        /// <summary>
        /// _clientSocket is neither written by ToBytes nor read by FromBytes.
        /// </summary>
        private Socket _clientSocket;   private byte[] _content;
        private int _size;                      private byte _flag, _class;

        public Socket clientSocket { get { return _clientSocket; } set { _clientSocket = value; } }
        public byte[] Content { get { return _content; } set { _content = value; } }
        public int Size { get { return _size; } set { _size = value; } }
        public byte Flag { get { return _flag; } set { _flag = value; } }
        public byte Class { get { return _class; } set { _class = value; } }

        public Message() { }

        public Message(byte @class, byte flag, byte[] content, Socket clientSocket)
        {
            // Size is taken from content.Length so the header written by ToBytes matches the
            // content.
            this.Class = @class; this.Flag = flag; this.Size = content.Length;
            this.Content = content; this.clientSocket = clientSocket;
        }

        public Message(byte @class, byte flag, byte[] content)
        {
            this.Class = @class; this.Flag = flag; this.Size = content.Length;
            this.Content = content;
        }

        /// <summary>
        /// Produces 1 + 1 + 4 + Size bytes; for example, 3 content bytes give a 9-byte array.
        /// Content is written only when Size is positive.
        /// </summary>
        public byte[] ToBytes() //向后面的数据填充
        {
            byte[] buffer;
            using (MemoryStream stream = new MemoryStream())
            {
                BinaryWriter writer = new BinaryWriter(stream);
                writer.Write(Class);
                writer.Write(Flag);
                writer.Write(Size);
                if (Size > 0)
                {
                    writer.Write(Content);
                }
                buffer = stream.ToArray();
                writer.Close();
            }
            return buffer;
        }

        /// <summary>
        /// Reads the same layout ToBytes writes; BinaryReader.ReadInt32 throws EndOfStreamException
        /// when Buffer has fewer than 6 bytes, and ReadBytes returns fewer than Size bytes if
        /// Buffer is short.
        /// </summary>
        public static Message FromBytes(byte[] Buffer)
        {
            Message msg = new Message();
            using (MemoryStream stream = new MemoryStream(Buffer))
            {
                BinaryReader reader = new BinaryReader(stream);
                msg.Class = reader.ReadByte();
                msg.Flag = reader.ReadByte();
                msg.Size = reader.ReadInt32();
                if (msg.Size > 0)
                {
                    msg.Content = reader.ReadBytes(msg.Size);
                }
                reader.Close();
            }
            return msg;
        }
    }



    // ********************IProcessor*****************************

    public interface IProcessor
    {
        /// <summary>
        /// ClientControler passes a Message here, the boolean socket.Connected to connetData and an
        /// error string to OnError, each posted through its captured context.
        /// </summary>
        void ProcessData(Object receivedData);
        void connetData(Object conData);
        void OnError(Object errData);

    }

}
