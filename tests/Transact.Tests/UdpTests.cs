/*
 * Check the UDP classes over loopback: a server that sends to multicast groups registered under
 * names, and a direct server and client that exchange datagrams. The multicast test shows that
 * endpoint names must be unique and that an unknown name raises TAException. The direct test shows
 * that a server replies to the last client that solicited it. When nobody has, it uses its
 * configured remote address and ConnectionPort. A started client listens on its own port and
 * answers whoever sent to it last.
 */
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Transact.Communications;
using Transact.Communications.UDP;
using Transact.Utilities.Exceptions;
using Xunit;

namespace Transact.Tests
{
    public class UdpTests
    {
        [Fact]
        public void ServerSendsToMulticastGroupByEndpointName()
        {
            int port = Net.FreePort();
            TAUDPServer server = new TAUDPServer("127.0.0.1", 8192);
            Assert.True(server.StartUDPServer());
            Assert.True(server.AddEndPoint("prices", "239.1.2.3", port));
            // A second registration under an existing name is refused, even with a different group
            // address.
            Assert.False(server.AddEndPoint("prices", "239.1.2.4", port));
            Assert.Throws<TAException>(() => server.SendPacket("orders", new byte[1]));

            var received = new BlockingCollection<string>();
            // Both address arguments name the group the session joins, and it receives on the port
            // the server sends to; packets must come out in send order.
            TAUDPSession session = new TAUDPSession("239.1.2.3", "239.1.2.3", port, 8192);
            session.OnNewPacketEventHandler += (s, p) => received.Add(Encoding.ASCII.GetString(p));
            Assert.Equal(SessionStatusEnums.CONNECTED, session.ConnectToServer());

            server.SendPacket("prices", Encoding.ASCII.GetBytes("one"));
            server.SendPacket("prices", Encoding.ASCII.GetBytes("two"));
            Assert.Equal("one", Net.Take(received));
            Assert.Equal("two", Net.Take(received));
            session.CloseConnectToServer();
            server.ShutdownServer();
        }

        [Fact]
        public void DirectClientAndServerAnswerEachOther()
        {
            int port = Net.FreePort();
            var atServer = new BlockingCollection<byte[]>();
            var atClient = new BlockingCollection<byte[]>();
            TAUDPDirectServer server = new TAUDPDirectServer("127.0.0.1", "127.0.0.1", port, 8192, 1);
            server.OnUDPPacketReceived += (s, data) => atServer.Add(data);
            TAUDPDirectClient client = new TAUDPDirectClient("127.0.0.1", port);
            client.OnNewPacketEventHandler += (s, p) => atClient.Add(p);

            // The solicitation carries the integer as BitConverter bytes in this machine's byte
            // order, so the server sees exactly those four bytes; it is sent before Start.
            client.SendSolicitedUDPPacket(4711, false);
            Assert.Equal(BitConverter.GetBytes(4711), Net.Take(atServer));
            Assert.True(client.Start());
            // Send returns the number of bytes sent, here 3.
            Assert.Equal(3, server.Send(new byte[] { 7, 8, 9 }));
            Assert.Equal(new byte[] { 7, 8, 9 }, Net.Take(atClient));

            // The server keeps listening, and answers whoever solicited last.
            var atSecond = new BlockingCollection<byte[]>();
            TAUDPDirectClient second = new TAUDPDirectClient("127.0.0.1", port);
            second.OnNewPacketEventHandler += (s, p) => atSecond.Add(p);
            second.SendSolicitedUDPPacket(2, false);
            Assert.Equal(BitConverter.GetBytes(2), Net.Take(atServer));
            Assert.True(second.Start());
            // A returned count of 2 and delivery only to the second client show that the reply
            // target moved to the newest solicitor.
            Assert.Equal(2, server.Send(new byte[] { 5, 6 }));
            Assert.Equal(new byte[] { 5, 6 }, Net.Take(atSecond));
            client.Stop();
            second.Stop();
            server.Dispose();

            // A server that has heard nobody sends to its remote address and port.
            using (UdpClient peer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                // A ten-second receive timeout makes Receive throw instead of blocking forever if
                // nothing arrives.
                peer.Client.ReceiveTimeout = 10000;
                TAUDPDirectServer quiet = new TAUDPDirectServer("127.0.0.1", "127.0.0.1", Net.FreePort(), 8192, 1);
                // The quiet server's own port is another free one, and ConnectionPort is pointed
                // at the peer so that the datagram lands there.
                quiet.ConnectionPort = ((IPEndPoint)peer.Client.LocalEndPoint).Port;
                Assert.Equal(1, quiet.Send(new byte[] { 3 }));
                IPEndPoint from = null;
                Assert.Equal(new byte[] { 3 }, peer.Receive(ref from));
                quiet.Dispose();

                // A client started before it sends listens on its own port, and answers the last
                // sender.
                int own = Net.FreePort();
                TAUDPDirectClient fresh = new TAUDPDirectClient("127.0.0.1", own);
                fresh.OnNewPacketEventHandler += (s, p) => atClient.Add(p);
                Assert.True(fresh.Start());
                peer.Send(new byte[] { 4 }, 1, new IPEndPoint(IPAddress.Loopback, own));
                Assert.Equal(new byte[] { 4 }, Net.Take(atClient));
                // The peer's datagram made the peer the last sender, so the solicitation goes back
                // to the peer's port.
                fresh.SendSolicitedUDPPacket(5, false);
                Assert.Equal(BitConverter.GetBytes(5), peer.Receive(ref from));
                fresh.Stop();
            }
            // The .invalid top-level domain never resolves, so building a server with it as the
            // remote host fails with a SocketException or a subclass of it.
            Assert.ThrowsAny<SocketException>(() => new TAUDPDirectServer("127.0.0.1", "no-such-host.invalid", port, 8192, 1));
        }
    }
}
