namespace Transact.Communications
{
    /// <summary>
    /// Reasons carried in DisconnectArgs; the UDP session uses ConnectError and
    /// SocketReadException.
    /// </summary>
    public enum TcpErrorCodes
    {
        /// <summary>
        /// Default Disconnect code. This code must not be used where there is another value which would make more sense.
        /// </summary>
        SocketClosed,
        /// <summary>
        /// The length of the new packet is zero which is invalid.
        /// This can happen if something went wrong with the protocol or the
        /// connection was interrupted but the receive method was not notified
        /// as expected. 
        /// </summary>
        InvalidPacket,
        SocketReadException,
        SocketSendException,
        ConnectError
    }

    public enum SessionStatusEnums
    {
        CONNECTING,
        CONNECTED,
        DISCONNECTED,
        RECONNECTING
    }

    /// <summary>
    /// Packet type values reserved for protocol use; application packets must not use 254 or 255.
    /// </summary>
    public enum ReservedPacketTypes
    {
        KeepAlive = 254,
        SessionID = 255
    }

}
