/*
 * Holds one packet as a header (type and payload size) plus a payload array, and builds the wire
 * buffer of header bytes followed by the payload.
 */
using System;

namespace Transact.Communications.TCP
{
    [Serializable]
    public class TcpRawPacket
    {
        protected internal byte[] _PacketData;
        /// <summary>
        /// Must equal the packed size of TcpPacketHeader (1 + 2 bytes), because GetPacketBuffer
        /// copies exactly this many serialized header bytes.
        /// </summary>
        internal static readonly int _HeaderSize = 3;

        private TcpPacketHeader _PacketHeader;

        public static int HeaderSize
        {
            get
            {
                return _HeaderSize;
            }
        }


        public byte[] PacketData
        {
            get
            {
                return _PacketData;
            }
        }


        public int PacketType
        {
            get
            {
                return _PacketHeader._PacketType;
            }
        }


        public int PacketSize
        {
            get
            {
                return _PacketHeader._PacketSize;
            }
        }


        public int SendBufferSize
        {
            get
            {
                return TcpRawPacket.HeaderSize + _PacketHeader._PacketSize; 
            }
        }

        /// <summary>
        /// Values are truncated by the casts, so a packetSize of 70000 is stored as 4464 in an
        /// unchecked context.
        /// </summary>
        public TcpRawPacket(int packetType, int packetSize, byte[] packetData)
        {
            _PacketHeader._PacketType = (byte)packetType;
            _PacketHeader._PacketSize = (ushort)packetSize;
            _PacketData = packetData;
        }

        public TcpRawPacket(byte packetType, ushort packetSize, byte[] packetData)
        {
            _PacketHeader._PacketType = packetType;
            _PacketHeader._PacketSize = packetSize;
            _PacketData = packetData;
        }

        internal byte[] GetPacketBuffer()
        {
            try
            {
                // Sized from the header's size field, not from packetData.Length; for a size of 10
                // the buffer is 13 bytes.
                byte[] packetBuffer = new byte[TcpRawPacket.HeaderSize + _PacketHeader._PacketSize];

                byte[] sizeBuffer = Transact.Utilities.Serialize.Serializers.RawSerialize(_PacketHeader);
                Buffer.BlockCopy(sizeBuffer, 0, packetBuffer, 0, TcpRawPacket.HeaderSize);
                // Copies _PacketSize payload bytes; a shorter _PacketData makes BlockCopy throw,
                // which surfaces as the wrapping TAException.
                Buffer.BlockCopy(_PacketData, 0, packetBuffer, TcpRawPacket.HeaderSize, _PacketHeader._PacketSize);

                return packetBuffer;
            }
            catch (Exception ex)
            {
                throw new Transact.Utilities.Exceptions.TAException("GetPacketBuffer Exception", ex);
            }
        }
    }
}
