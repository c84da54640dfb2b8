/*
 * Buffers bytes from a TCP connection and splits them into frames made of a 1-byte class, a 1-byte
 * flag, a 4-byte little-endian size and then that many content bytes. Write adds bytes after the
 * valid data and grows the array when needed. Read parses one frame from offset 0 and, if the
 * whole frame is present, removes it so the next frame starts at offset 0. Read and Write lock the
 * instance, so they never run at the same time on one stream.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Runtime.CompilerServices;

namespace SocketServer
{
    public class MessageStream
    {
        private byte[] buffer;
        /// <summary>
        /// Only a cursor for Read, reset to 0 on every call; length counts the valid bytes from
        /// offset 0.
        /// </summary>
        private int position;
        private int length;
        private int capacity;

        public MessageStream()
        {
            this.buffer = new byte[0];
            this.position = 0;
            this.length = 0;
            this.capacity = 0;
        }
        //读一个字节
        private byte ReadByte()
        {
            if (this.position >= this.length)
            {
                return 0;
            }
            return this.buffer[this.position++];
        }
        //读一个int型
        private int ReadInt()
        {
            int nextPosition = this.position += 4;
            if (nextPosition > this.length)
            {
                this.position = this.length;
                return -1;
            }
            // Little-endian: bytes 10 00 00 00 give 16.
            return this.buffer[nextPosition - 4] | this.buffer[nextPosition - 3] << 8 | this.buffer[nextPosition - 2] << 16 | this.buffer[nextPosition - 1] << 24;
        }
        //读一段字节流
        private byte[] ReadBytes(int count)
        {
            int readcount = this.length - this.position;
            if (readcount > count)
            {
                readcount = count;
            }
            if (readcount <= 0)
            {
                return null;
            }
            byte[] result = new byte[readcount];
            // Up to 8 bytes are copied in a loop and longer runs with BlockCopy; the result is the
            // same either way.
            if (readcount > 8)
            {
                System.Buffer.BlockCopy(this.buffer, this.position, result, 0, readcount);
            }
            else
            {
                for (int i = readcount - 1; i >= 0; i--)
                {
                    result[i] = this.buffer[this.position + i];
                }
            }
            this.position += readcount;
            return result;
        }

        //读取消息；接收线程写入的同时，界面线程在读，故读写互斥
        [MethodImpl(MethodImplOptions.Synchronized)]
        public bool Read(out Message message)
        {
            message = null;
            this.position = 0;
            if (this.length >= 6)
            {
                message = new Message();//初始化消息对象
                ///消息格式
                message.Class = this.ReadByte();
                message.Flag = this.ReadByte();
                message.Size = this.ReadInt();
                // Read only parses when at least 6 bytes are present, so ReadInt cannot run short
                // here. A negative size means the length field has its top bit set, for example FF
                // FF FF FF gives -1.
                if (message.Size < 0)
                {
                    ///长度无效，丢弃已缓存的数据
                    message = null;
                    this.Remove(this.length);
                    // Returns false rather than throwing, so the caller sees no message and all
                    // buffered bytes are dropped.
                    return false;
                }
                if (message.Size > 0)
                {
                    // The content must fit in the bytes after the 6-byte header. Otherwise nothing
                    // is removed, and the partial frame waits for more Write calls.
                    if (message.Size <= this.length - this.position)
                    {
                        message.Content = ReadBytes(message.Size);
                    }
                    else
                    {
                        message = null;
                        return false;
                    }
                }

                ///指针放在尾部方便下次写操作
                this.Remove(message.Size + 6);
                // With length 20 and Size 10, the Remove above drops 16 bytes and leaves 4 bytes
                // of the next frame at offset 0.
                return true;
            }
            return false;
        }
        //用来初始化buffer
        private void EnsureCapacity(int value)
        {
            if (value <= this.capacity)
            {
                return;
            }
            ///初始化长度
            int newCapacity = value;
            // A request of 300 with capacity 256 gets 512, because the new capacity is at least
            // 256 and at least twice the old one.
            if (newCapacity < 256)
                newCapacity = 256;
            if (newCapacity < this.capacity * 2)
                newCapacity = this.capacity * 2;
            byte[] newBuffer = new byte[newCapacity];
            if (this.length > 0)
            {
                System.Buffer.BlockCopy(this.buffer, 0, newBuffer, 0, this.length);
            }
            this.buffer = newBuffer;
            this.capacity = newCapacity;
        }
        //write处理
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void Write(byte[] inbuffer, int offset, int count)
        {
            // Clamps count so the copy never reads past the end of inbuffer.
            if (inbuffer.Length - offset < count)
            {
                count = inbuffer.Length - offset;
            }
            this.EnsureCapacity(this.length + count);
            //重置buffer中length后面的数组内容
            Array.Clear(this.buffer, this.length, this.capacity - this.length);
            //将inbuffer中的内容复制到指定的数组中
            System.Buffer.BlockCopy(inbuffer, offset, this.buffer, this.length, count);
            this.length += count;
        }
        //重置
        private void Remove(int count)
        {
            if (this.length >= count)
            {
                // Moves the bytes after the removed ones down to offset 0. A count larger than
                // length takes the path below and empties the buffer.
                System.Buffer.BlockCopy(this.buffer, count, this.buffer, 0, this.length - count);
                this.length -= count;
                Array.Clear(this.buffer, this.length, this.capacity - this.length);
                return;
            }
            ///重置为流缓冲区起始点
            this.length = 0;
            Array.Clear(this.buffer, 0, this.capacity);
        }
    }
}
