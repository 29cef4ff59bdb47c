using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Transact.Communications.TCP;
using Xunit;

namespace Transact.Tests
{
    /// <summary>
    /// Test helpers: a free loopback port, a server with one accepted session, and waits.
    /// </summary>
    static class Net
    {
        public static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public static void WaitFor(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(10);
            while (!condition())
            {
                Assert.True(DateTime.Now < end, "timed out");
                Thread.Sleep(10);
            }
        }

        public static T Take<T>(BlockingCollection<T> queue)
        {
            T item;
            Assert.True(queue.TryTake(out item, 10000), "nothing arrived");
            return item;
        }

        /// <summary>
        /// Starts a server on 127.0.0.1 and hands back each accepted session, with its packets
        /// queued as they arrive.
        /// </summary>
        public static TATcpServer StartServer(int port, BlockingCollection<TATcpSession> sessions, BlockingCollection<TcpRawPacket> packets)
        {
            TATcpServer server = new TATcpServer("127.0.0.1", port, 4096);
            server.OnServerSessionConnectedEventHandler += s =>
            {
                s.OnNewPacketEventHandler += (sender, p) => packets.Add(p);
                sessions.Add(s);
            };
            Assert.True(server.StartServer());
            return server;
        }
    }
}
