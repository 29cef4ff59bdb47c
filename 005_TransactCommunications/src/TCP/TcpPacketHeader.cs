using System.Runtime.InteropServices;

namespace Transact.Communications.TCP
{
    /// <summary>
    /// Pack = 1 removes padding so the header is exactly 3 bytes: type byte then 16-bit size.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct TcpPacketHeader
    {
        public byte _PacketType;
        public ushort _PacketSize;
    }

}
