using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Transact.Communications.TCP;
using Transact.Utilities;
using Transact.Utilities.Serialize;
using Transact.WireTypes;

namespace Transact.Example
{
    /// <summary>
    /// One short example per Transact library, chosen by the first argument.
    /// </summary>
    class Program
    {
        static int Main(string[] args)
        {
            switch (args.Length > 0 ? args[0] : "")
            {
                case "tcp":
                    TcpRawPacket packet = Exchange(1, new byte[] { 72, 105, 33 });
                    Console.WriteLine("packet type {0}, {1} bytes: {2}", packet.PacketType, packet.PacketSize, BitConverter.ToString(packet.PacketData));
                    return 0;
                case "order":
                    structOrder order = new structOrder();
                    order.accountID = 1001;
                    order.contractID = 42;
                    order.orderType = enumOrderTypes.Limit;
                    order.orderStatus = enumOrderStatus.New;
                    order.buy = true;
                    order.qty = 3;
                    order.price = 450025;
                    order.symbol = "ESZ6";
                    TcpRawPacket orderPacket = Exchange((short)msgID.msgOrder, Serializers.RawSerialize(order));
                    structOrder received = (structOrder)Serializers.RawDeserialize(orderPacket.PacketData, typeof(structOrder));
                    Console.WriteLine("{0}: account {1} {2} {3} {4} {5} @ {6} ({7})", (msgID)orderPacket.PacketType, received.accountID,
                        received.buy ? "buys" : "sells", received.qty, received.symbol, received.orderType, received.price, received.orderStatus);
                    return 0;
                default:
                    Console.WriteLine("usage: Transact.Example tcp | order");
                    return 1;
            }
        }

        /// <summary>
        /// Starts a server on 127.0.0.1, connects a session to it, sends one packet from the
        /// session and returns the packet as the server received it.
        /// </summary>
        static TcpRawPacket Exchange(short packetType, byte[] data)
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            TcpRawPacket received = null;
            ManualResetEvent accepted = new ManualResetEvent(false), arrived = new ManualResetEvent(false);
            TATcpServer server = new TATcpServer("127.0.0.1", port, 4096);
            server.OnServerSessionConnectedEventHandler += s =>
            {
                s.OnNewPacketEventHandler += (sender, p) => { received = p; arrived.Set(); };
                accepted.Set();
            };
            server.StartServer();

            TATcpSession session = new TATcpSession("127.0.0.1", port, 4096);
            session.ConnectToServer();
            accepted.WaitOne(10000);
            session.SendBytes(packetType, data);
            arrived.WaitOne(10000);
            session.CloseConnectToServer();
            server.StopServer();
            return received;
        }
    }
}
