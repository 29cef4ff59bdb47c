/*
 * Callback signatures for a UDP server's received packets and error messages.
 */
namespace Transact.Communications.UDP
{
    public delegate void OnUDPPacketRecievedHand( TAUDPDirectServer sender, byte[] data);
    public delegate void OnUDPServerErrorHand(TAUDPDirectServer sender, string Msg);
}
