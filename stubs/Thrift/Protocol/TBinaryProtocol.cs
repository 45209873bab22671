// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using System;
using System.Text;
using Thrift.Transport;

namespace Thrift.Protocol
{
    /// <summary>
    /// The Thrift binary protocol: big-endian integers, strings as i32 length + UTF-8 bytes,
    /// strict message headers (version 0x80010000 | type).
    /// </summary>
    public class TBinaryProtocol : TProtocol
    {
        protected const uint VERSION_MASK = 0xffff0000;
        protected const uint VERSION_1 = 0x80010000;

        private readonly byte[] buffer = new byte[8];

        public TBinaryProtocol(TTransport transport) : base(transport)
        {
        }

        public override void WriteMessageBegin(TMessage message)
        {
            WriteI32((int)(VERSION_1 | (uint)message.Type));
            WriteString(message.Name);
            WriteI32(message.SeqID);
        }

        public override void WriteMessageEnd()
        {
        }

        public override void WriteStructBegin(TStruct struc)
        {
        }

        public override void WriteStructEnd()
        {
        }

        public override void WriteFieldBegin(TField field)
        {
            WriteByte((sbyte)field.Type);
            WriteI16(field.ID);
        }

        public override void WriteFieldEnd()
        {
        }

        public override void WriteFieldStop()
        {
            WriteByte((sbyte)TType.Stop);
        }

        public override void WriteMapBegin(TMap map)
        {
            WriteByte((sbyte)map.KeyType);
            WriteByte((sbyte)map.ValueType);
            WriteI32(map.Count);
        }

        public override void WriteMapEnd()
        {
        }

        public override void WriteListBegin(TList list)
        {
            WriteByte((sbyte)list.ElementType);
            WriteI32(list.Count);
        }

        public override void WriteListEnd()
        {
        }

        public override void WriteBool(bool b)
        {
            WriteByte(b ? (sbyte)1 : (sbyte)0);
        }

        private void WriteByte(sbyte b)
        {
            buffer[0] = (byte)b;
            trans.Write(buffer, 0, 1);
        }

        private void WriteI16(short s)
        {
            buffer[0] = (byte)(0xff & (s >> 8));
            buffer[1] = (byte)(0xff & s);
            trans.Write(buffer, 0, 2);
        }

        public override void WriteI32(int i32)
        {
            buffer[0] = (byte)(0xff & (i32 >> 24));
            buffer[1] = (byte)(0xff & (i32 >> 16));
            buffer[2] = (byte)(0xff & (i32 >> 8));
            buffer[3] = (byte)(0xff & i32);
            trans.Write(buffer, 0, 4);
        }

        public override void WriteI64(long i64)
        {
            for (int i = 0; i < 8; i++)
            {
                buffer[i] = (byte)(0xff & (i64 >> (56 - 8 * i)));
            }

            trans.Write(buffer, 0, 8);
        }

        public override void WriteString(string s)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(s);
            WriteI32(bytes.Length);
            trans.Write(bytes, 0, bytes.Length);
        }

        public override TMessage ReadMessageBegin()
        {
            int size = ReadI32();
            if (size >= 0)
            {
                throw new TProtocolException(TProtocolException.BAD_VERSION, "Missing version in ReadMessageBegin, old client?");
            }

            uint version = (uint)size & VERSION_MASK;
            if (version != VERSION_1)
            {
                throw new TProtocolException(TProtocolException.BAD_VERSION, "Bad version in ReadMessageBegin: " + version);
            }

            var message = new TMessage();
            message.Type = (TMessageType)(size & 0x000000ff);
            message.Name = ReadString();
            message.SeqID = ReadI32();
            return message;
        }

        public override void ReadMessageEnd()
        {
        }

        public override TStruct ReadStructBegin()
        {
            return new TStruct();
        }

        public override void ReadStructEnd()
        {
        }

        public override TField ReadFieldBegin()
        {
            var field = new TField();
            field.Type = (TType)ReadByte();
            if (field.Type != TType.Stop)
            {
                field.ID = ReadI16();
            }

            return field;
        }

        public override void ReadFieldEnd()
        {
        }

        public override TMap ReadMapBegin()
        {
            var map = new TMap();
            map.KeyType = (TType)ReadByte();
            map.ValueType = (TType)ReadByte();
            map.Count = ReadSize();
            return map;
        }

        public override void ReadMapEnd()
        {
        }

        public override TList ReadListBegin()
        {
            var list = new TList();
            list.ElementType = (TType)ReadByte();
            list.Count = ReadSize();
            return list;
        }

        public override void ReadListEnd()
        {
        }

        public override TSet ReadSetBegin()
        {
            var set = new TSet();
            set.ElementType = (TType)ReadByte();
            set.Count = ReadSize();
            return set;
        }

        public override void ReadSetEnd()
        {
        }

        public override bool ReadBool()
        {
            return ReadByte() == 1;
        }

        public override sbyte ReadByte()
        {
            trans.ReadAll(buffer, 0, 1);
            return (sbyte)buffer[0];
        }

        public override short ReadI16()
        {
            trans.ReadAll(buffer, 0, 2);
            return (short)(((buffer[0] & 0xff) << 8) | (buffer[1] & 0xff));
        }

        public override int ReadI32()
        {
            trans.ReadAll(buffer, 0, 4);
            return ((buffer[0] & 0xff) << 24) | ((buffer[1] & 0xff) << 16) | ((buffer[2] & 0xff) << 8) | (buffer[3] & 0xff);
        }

        public override long ReadI64()
        {
            trans.ReadAll(buffer, 0, 8);
            long value = 0;
            for (int i = 0; i < 8; i++)
            {
                value = (value << 8) | buffer[i];
            }

            return value;
        }

        public override double ReadDouble()
        {
            return BitConverter.Int64BitsToDouble(ReadI64());
        }

        public override string ReadString()
        {
            byte[] bytes = ReadBinary();
            return Encoding.UTF8.GetString(bytes, 0, bytes.Length);
        }

        public override byte[] ReadBinary()
        {
            int size = ReadSize();
            var bytes = new byte[size];
            trans.ReadAll(bytes, 0, size);
            return bytes;
        }

        private int ReadSize()
        {
            int size = ReadI32();
            if (size < 0)
            {
                throw new TProtocolException(TProtocolException.NEGATIVE_SIZE, "Negative length: " + size);
            }

            return size;
        }
    }
}
