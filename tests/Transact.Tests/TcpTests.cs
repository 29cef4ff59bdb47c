/*
 * Exercise the TCP session, server and packet reader over loopback, using the Net helpers to get a
 * free port, a running server and blocking queues that collect each accepted session and each
 * raised packet. Each test builds its own server on a fresh port and stops it at the end. A lost
 * packet or session shows up as a failed assertion from Net.Take or Net.WaitFor after about ten
 * seconds, not as a hang. The raw-socket test writes its bytes by hand, and those bytes show the
 * framing the reader expects: one type byte, then a two-byte little-endian length, then the data.
 */
using System.Collections.Concurrent;
using System.Net.Sockets;
using System.Threading;
using Transact.Communications;
using Transact.Communications.TCP;
using Xunit;

namespace Transact.Tests
{
    public class TcpTests
    {
        [Fact]
        public void SessionExchangesPacketsAndReportsDisconnect()
        {
            int port = Net.FreePort();
            var sessions = new BlockingCollection<TATcpSession>();
            var atServer = new BlockingCollection<TcpRawPacket>();
            var atClient = new BlockingCollection<TcpRawPacket>();
            TATcpServer server = Net.StartServer(port, sessions, atServer);

            TATcpSession client = new TATcpSession("127.0.0.1", port, 4096);
            client.OnNewPacketEventHandler += (s, p) => atClient.Add(p);
            Assert.Equal(SessionStatusEnums.CONNECTED, client.ConnectToServer());
            TATcpSession serverSide = Net.Take(sessions);
            // The client's session ID is only known some time after connecting, so the test polls
            // until it matches the server side's ID; the non-zero check shows an ID was really
            // assigned.
            Net.WaitFor(() => client.SessionID == serverSide.SessionID);
            Assert.NotEqual(0, client.SessionID);

            client.SendBytes(7, new byte[] { 1, 2, 3 });
            // Net.Take waits for the server's handler to queue the packet, and the type and bytes
            // must arrive unchanged.
            TcpRawPacket p1 = Net.Take(atServer);
            Assert.Equal(7, p1.PacketType);
            Assert.Equal(new byte[] { 1, 2, 3 }, p1.PacketData);

            serverSide.SendBytes(8, new byte[] { 4, 5 });
            TcpRawPacket p2 = Net.Take(atClient);
            Assert.Equal(8, p2.PacketType);
            Assert.Equal(new byte[] { 4, 5 }, p2.PacketData);

            // A keep-alive is consumed by the session; the next packet is the first one raised.
            client.SendBytes((short)ReservedPacketTypes.KeepAlive, new byte[0]);
            // The three sends below go through the buffered path and must arrive in send order.
            // The first packet taken must be type 10's data, which shows the keep-alive sent just
            // before never reached the handler.
            client.UseBufferedSends = true;
            for (byte i = 10; i < 13; i++)
                client.SendBytes(i, new byte[] { i });
            for (byte i = 10; i < 13; i++)
                Assert.Equal(new byte[] { i }, Net.Take(atServer).PacketData);
            // Batching turned on again after its loop ended, and a part of a buffer.
            client.UseBufferedSends = false;
            // Switching batching off lets its background thread finish, and waiting until that
            // thread is dead means the next switch-on has to start it again, which is the case
            // checked here.
            Net.WaitFor(() => !client._BufferedSendsThread.IsAlive);
            client.UseBufferedSends = true;
            // Offset 1 and count 2 select the middle bytes of the four-byte array, so only { 1, 2
            // } should reach the server.
            client.SendBytes(13, new byte[] { 0, 1, 2, 3 }, 1, 2);
            Assert.Equal(new byte[] { 1, 2 }, Net.Take(atServer).PacketData);

            // A session closed on purpose does not reconnect.
            DisconnectArgs reason = null;
            serverSide.OnSessionDisconnectEventHandler += (s, r) => reason = r;
            // Reconnect is set to true so the checks below show that closing by hand still ends
            // the session without a new connection reaching the server.
            client.Reconnect = true;
            client.CloseConnectToServer();
            Net.WaitFor(() => reason != null);
            Assert.Equal(TcpErrorCodes.SocketClosed, reason.ErrorCode);
            // No stray packet may follow the close, and no second session may be accepted within
            // one second.
            Assert.Equal(0, atServer.Count);
            TATcpSession again;
            Assert.False(sessions.TryTake(out again, 1000));

            server.StopServer();
            // Once StopServer has run, nothing listens on the port, so a plain TcpClient connect
            // fails.
            Assert.False(server.ListnerStarted);
            Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", port));
        }

        [Fact]
        public void ServerGoesOnAcceptingAfterAConnectHandlerThrows()
        {
            int port = Net.FreePort();
            var sessions = new BlockingCollection<TATcpSession>();
            TATcpServer server = Net.StartServer(port, sessions, new BlockingCollection<TcpRawPacket>());
            int calls = 0;
            // Net.StartServer's handler was added first, so it queues each session before this one
            // runs. This handler throws only on the first connection, and the second session still
            // arriving proves the server kept accepting after the exception.
            server.OnServerSessionConnectedEventHandler += s => { if (Interlocked.Increment(ref calls) == 1) throw new System.InvalidOperationException(); };
            using (new TcpClient("127.0.0.1", port))
            using (new TcpClient("127.0.0.1", port))
            {
                Net.Take(sessions);
                Net.Take(sessions);
            }
            server.StopServer();
        }

        [Fact]
        public void TcpKeepAliveTurnsOnAndOff()
        {
            int port = Net.FreePort();
            var sessions = new BlockingCollection<TATcpSession>();
            TATcpServer server = Net.StartServer(port, sessions, new BlockingCollection<TcpRawPacket>());
            TATcpSession client = new TATcpSession("127.0.0.1", port, 4096);
            Assert.Equal(SessionStatusEnums.CONNECTED, client.ConnectToServer());
            // The underlying Socket is read directly so the test can query the option the session
            // sets on it.
            Socket socket = client._Client.Client;

            // Only the on/off part is checked: the KeepAlive socket option must be non-zero after
            // enabling and zero after disabling.
            client.SetTCPKeepAlive(5000, 1000, true);
            Assert.NotEqual(0, (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive));
            client.SetTCPKeepAlive(0, 0, false);
            Assert.Equal(0, (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive));
            client.CloseConnectToServer();
            server.StopServer();
        }

        [Fact]
        public void ReaderJoinsSplitPacketsAndSplitsJoinedOnes()
        {
            int port = Net.FreePort();
            var sessions = new BlockingCollection<TATcpSession>();
            var packets = new BlockingCollection<TcpRawPacket>();
            TATcpServer server = Net.StartServer(port, sessions, packets);
            using (TcpClient raw = new TcpClient("127.0.0.1", port))
            {
                Net.Take(sessions);
                NetworkStream stream = raw.GetStream();
                // Two whole packets in one write, then one packet cut inside its header and its
                // data.
                stream.Write(new byte[] { 1, 2, 0, 0xA, 0xB, 2, 1, 0, 0xC }, 0, 9);
                // The first write held two whole packets, 1,2,0,A,B (type 1, length 2) and 2,1,0,C
                // (type 2, length 1). The third packet, type 3 with length 3, is sent as 3,3 then
                // 0,D then E,F, which cuts it between its two length bytes and again after its
                // first data byte.
                stream.Write(new byte[] { 3, 3 }, 0, 2);
                // The pauses make the pieces likely to arrive in separate reads, so the reader has
                // to keep a partial header and partial data between reads.
                Thread.Sleep(200);
                stream.Write(new byte[] { 0, 0xD }, 0, 2);
                Thread.Sleep(200);
                stream.Write(new byte[] { 0xE, 0xF }, 0, 2);

                TcpRawPacket a = Net.Take(packets), b = Net.Take(packets), c = Net.Take(packets);
                Assert.Equal(new byte[] { 0xA, 0xB }, a.PacketData);
                Assert.Equal(2, b.PacketType);
                Assert.Equal(new byte[] { 0xC }, b.PacketData);
                Assert.Equal(3, c.PacketType);
                Assert.Equal(new byte[] { 0xD, 0xE, 0xF }, c.PacketData);
            }
            server.StopServer();

            // A reader laid over a new buffer reads that buffer and hands back what follows.
            TcpRawPacketReader reader = new TcpRawPacketReader(16);
            // NewPacket gets six bytes: one complete five-byte packet and a trailing 9. It returns
            // the 9 as the unconsumed remainder, while DataBuffer holds the packet's data.
            Assert.Equal(new byte[] { 9 }, reader.NewPacket(new byte[] { 1, 2, 0, 0xA, 0xB, 9 }, 6));
            Assert.Equal(new byte[] { 0xA, 0xB }, reader.DataBuffer);
        }
    }
}
