using System;
using System.Collections.Concurrent;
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
            Assert.False(server.AddEndPoint("prices", "239.1.2.4", port));
            Assert.Throws<TAException>(() => server.SendPacket("orders", new byte[1]));

            var received = new BlockingCollection<string>();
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
            var atServer = new BlockingCollection<int>();
            var atClient = new BlockingCollection<byte[]>();
            TAUDPDirectServer server = new TAUDPDirectServer("127.0.0.1", "127.0.0.1", port, 8192, 1);
            server.OnUDPPacketReceived += (s, data) => atServer.Add(BitConverter.ToInt32(data, 0));
            TAUDPDirectClient client = new TAUDPDirectClient("127.0.0.1", port);
            client.OnNewPacketEventHandler += (s, p) => atClient.Add(p);

            client.SendSolicitedUDPPacket(4711, false);
            Assert.Equal(4711, Net.Take(atServer));
            Assert.True(client.Start());
            Assert.Equal(3, server.Send(new byte[] { 7, 8, 9 }));
            Assert.Equal(new byte[] { 7, 8, 9 }, new ArraySegment<byte>(Net.Take(atClient), 0, 3));

            // The server keeps listening, and answers whoever solicited last.
            var atSecond = new BlockingCollection<byte[]>();
            TAUDPDirectClient second = new TAUDPDirectClient("127.0.0.1", port);
            second.OnNewPacketEventHandler += (s, p) => atSecond.Add(p);
            second.SendSolicitedUDPPacket(2, false);
            Assert.Equal(2, Net.Take(atServer));
            Assert.True(second.Start());
            Assert.Equal(2, server.Send(new byte[] { 5, 6 }));
            Assert.Equal(new byte[] { 5, 6 }, new ArraySegment<byte>(Net.Take(atSecond), 0, 2));
            client.Stop();
            second.Stop();
            server.Dispose();
        }
    }
}
