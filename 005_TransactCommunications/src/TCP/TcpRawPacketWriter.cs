/*
 * Builds a packet of the given type whose size is the whole array's length.
 */
namespace Transact.Communications.TCP
{
   public class TcpRawPacketWriter
   {

	  public TcpRawPacket CreatePacketFromBytes(int packetType, byte[] buffer)
	  {
	    return new TcpRawPacket(packetType, buffer.Length, buffer);
	  }
    }
}
