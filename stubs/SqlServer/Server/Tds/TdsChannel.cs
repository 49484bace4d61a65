// SQL Server stand-in: TDS packet framing over one client socket (messages in, packets out).
using System;
using System.IO;

namespace SqlServerStandIn.Tds
{
    /// <summary>Packet types of TDS 7.4.</summary>
    internal static class PacketType
    {
        public const byte SqlBatch = 1;
        public const byte Rpc = 3;
        public const byte Reply = 4;
        public const byte Attention = 6;
        public const byte BulkLoad = 7;
        public const byte TransactionManager = 14;
        public const byte Login7 = 16;
        public const byte PreLogin = 18;
    }

    /// <summary>One whole client message: its packet type, the status bits of its first packet and its data.</summary>
    internal sealed class TdsMessage
    {
        public byte Type;
        public byte Status;
        public byte[] Data;
        public bool ResetConnection => (Status & 0x18) != 0;
    }

    /// <summary>Reads client messages and writes server replies, split into packets of the agreed size.</summary>
    internal sealed class TdsChannel
    {
        private readonly Stream stream;
        private readonly byte[] header = new byte[8];
        public int PacketSize = 4096;

        public TdsChannel(Stream stream)
        {
            this.stream = stream;
        }

        /// <summary>Reads packets up to the end-of-message bit; null when the client has gone.</summary>
        public TdsMessage Read()
        {
            var data = new MemoryStream();
            TdsMessage message = null;
            while (true)
            {
                if (!ReadExactly(header, 8))
                {
                    return null;
                }
                int length = (header[2] << 8) | header[3];
                if (length < 8)
                {
                    throw new InvalidDataException("Bad TDS packet length " + length);
                }
                if (message == null)
                {
                    message = new TdsMessage { Type = header[0], Status = header[1] };
                }
                var body = new byte[length - 8];
                if (!ReadExactly(body, body.Length))
                {
                    return null;
                }
                data.Write(body, 0, body.Length);
                if ((header[1] & 0x01) != 0)
                {
                    break;
                }
            }
            message.Data = data.ToArray();
            return message;
        }

        private bool ReadExactly(byte[] buffer, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n <= 0)
                {
                    return false;
                }
                read += n;
            }
            return true;
        }

        /// <summary>Sends one packet of a reply.</summary>
        public void WritePacket(byte type, byte[] data, int offset, int count, bool last, byte id)
        {
            var packet = new byte[count + 8];
            packet[0] = type;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((count + 8) >> 8);
            packet[3] = (byte)(count + 8);
            packet[6] = id;
            Buffer.BlockCopy(data, offset, packet, 8, count);
            stream.Write(packet, 0, packet.Length);
            if (last)
            {
                stream.Flush();
            }
        }
    }
}
