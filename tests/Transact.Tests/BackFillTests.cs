/*
 * Runs TABackFillServerAPI against a backfill server process started for each test on a free local
 * port, and compares what arrives with backfill.csv. The constructor waits for the server's first
 * output line before any test connects, Connect waits for OnServerConnected, and results are
 * checked once a synchronous call returns or, for asynchronous calls, after OnRequestEnded is
 * raised. Two tests use a TATcpServer of their own to control what the client receives.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Transact.BackfillServer.Common;
using Transact.BackFillServer.Client;
using Transact.Communications.TCP;
using Xunit;

namespace Transact.Tests
{
    /// <summary>
    /// The client against the stand-in server, started as its own process on 127.0.0.1.
    /// </summary>
    public class BackFillTests : IDisposable
    {
        /// <summary>
        /// Both ends of the range are inclusive in Expected.
        /// </summary>
        const long Start = 20261215093500, End = 20261215094500;
        readonly Process _Server;
        /// <summary>
        /// Set before the constructor body runs, so the server process is started on this port.
        /// </summary>
        readonly int _Port = Net.FreePort();

        public BackFillTests()
        {
            // The executable runs under mono with the port as its only argument.
            ProcessStartInfo info = new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackFillServer.exe") + " " + _Port);
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            _Server = Process.Start(info);
            // Reading the first output line blocks until the server reports it is listening, so no
            // connection is tried too early.
            Assert.StartsWith("listening", _Server.StandardOutput.ReadLine());
        }

        public void Dispose()
        {
            // A test that killed the server itself leaves nothing to kill.
            if (!_Server.HasExited)
                _Server.Kill();
        }

        /// <summary>
        /// The times of the data file's records of one kind and contract within [Start, End].
        /// </summary>
        static long[] Expected(string kind, int contract)
        {
            // Each line is kind, contract, time; B lines are minute bars and T lines ticks,
            // matched against the callbacks they feed.
            return File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "backfill.csv"))
                .Select(l => l.Split(','))
                .Where(f => f[0] == kind && f[1] == contract.ToString())
                .Select(f => long.Parse(f[2]))
                .Where(t => t >= Start && t <= End).ToArray();
        }

        TABackFillServerAPI Connect()
        {
            TABackFillServerAPI api = new TABackFillServerAPI("127.0.0.1", _Port);
            ManualResetEvent connected = new ManualResetEvent(false);
            api.OnServerConnected += () => connected.Set();
            // A true return is not enough: the test also waits up to 10 s for the connected event
            // before checking IsConnected.
            Assert.True(api.ConnectToBackFillServer());
            Assert.True(connected.WaitOne(10000));
            Assert.True(api.IsConnected);
            return api;
        }

        [Fact]
        public void SyncRequestsReturnEveryRecordOfTheRange()
        {
            TABackFillServerAPI api = Connect();
            List<long[]> bars = new List<long[]>(), ticks = new List<long[]>();
            api.OnMinBarCallBack += (id, q) => bars.Add(q.Select(b => b.time).ToArray());
            api.OnTicksCallBack += (id, q) => ticks.Add(q.Select(t => t.time).ToArray());

            Assert.True(api.SendSyncRequest(1, Start, End, 1));
            // The records are checked as soon as the call returns, so a synchronous request has
            // delivered its callback by then.
            Assert.Equal(Expected("B", 1), bars.Single());
            // The five-argument form returns ticks, here of contract 2.
            Assert.True(api.SendSyncRequest(2, Start, End, 0, 2));
            Assert.Equal(Expected("T", 2), ticks.Single());
            Assert.True(api.SendSyncRequest(BackFillServerRequestTypes.Ticks, 3, Start, End, 3));
            Assert.Equal(Expected("T", 3), ticks[1]);
            Assert.True(api.SendSyncRequest(BackFillServerRequestTypes.MinBars, 3, Start, End, 4));
            Assert.Equal(Expected("B", 3), bars[1]);
            // The same request id again gets its own records.
            Task<bool> again = Task.Run(() => api.SendSyncRequest(1, Start, End, 1));
            Assert.True(again.Wait(10000) && again.Result);
            Assert.Equal(Expected("B", 1), bars[2]);
        }

        [Fact]
        public void AsyncRequestsArriveInChunks()
        {
            TABackFillServerAPI api = Connect();
            var started = new BlockingCollection<string>();
            var ended = new BlockingCollection<int>();
            List<int> chunks = new List<int>();
            List<long> times = new List<long>();
            api.OnRequestStarted += (id, type, count, chunk) => started.Add(id + " " + type + " " + count + " " + chunk);
            api.OnMinBarCallBack += (id, q) => { chunks.Add(q.Count); times.AddRange(q.Select(b => b.time)); };
            api.OnTicksCallBack += (id, q) => { chunks.Add(q.Count); times.AddRange(q.Select(t => t.time)); };
            api.OnRequestEnded += (id, type) => ended.Add(id);

            Assert.True(api.SendAsyncRequest(2, Start, End, 7));
            // OnRequestStarted reports the id, the type, the record count and a chunk size of 25.
            Assert.Equal("7 MinBars " + Expected("B", 2).Length + " 25", Net.Take(started));
            Assert.Equal(7, Net.Take(ended));
            Assert.Equal(Expected("B", 2), times);

            chunks.Clear();
            times.Clear();
            Assert.True(api.SendAsyncRequest(1, Start, End, 4, 8));
            Assert.Equal("8 Ticks 31 25", Net.Take(started));
            Assert.Equal(8, Net.Take(ended));
            // 31 ticks arrive as one chunk of 25 and a remainder of 6.
            Assert.Equal(new[] { 25, 6 }, chunks);
            Assert.Equal(Expected("T", 1), times);
        }

        [Fact]
        public void SendsFailWhenNotConnectedAndLossIsReported()
        {
            TABackFillServerAPI api = new TABackFillServerAPI("127.0.0.1", _Port);
            // Every overload refuses to send before a connection is made.
            Assert.False(api.SendAsyncRequest(1, Start, End, 1));
            Assert.False(api.SendAsyncRequest(1, Start, End, 1, 2));
            Assert.False(api.SendAsyncRequest(BackFillServerRequestTypes.Ticks, 1, Start, End, 3));
            Assert.False(api.SendSyncRequest(1, Start, End, 4));
            Assert.False(api.SendSyncRequest(1, Start, End, 1, 5));
            Assert.False(api.SendSyncRequest(BackFillServerRequestTypes.MinBars, 1, Start, End, 6));

            api = Connect();
            var reasons = new BlockingCollection<string>();
            api.OnServerDisConnected += reason => reasons.Add(reason);
            // Killing the server has to raise OnServerDisConnected with a reason and clear
            // IsConnected.
            _Server.Kill();
            Assert.NotEmpty(Net.Take(reasons));
            Assert.False(api.IsConnected);

            // A connection lost during a synchronous request ends it as failed.
            var sessions = new BlockingCollection<TATcpSession>();
            var packets = new BlockingCollection<TcpRawPacket>();
            int port = Net.FreePort();
            // A bare TATcpServer takes the server's place so the test can close the session
            // itself.
            TATcpServer server = Net.StartServer(port, sessions, packets);
            api = new TABackFillServerAPI("127.0.0.1", port);
            Assert.True(api.ConnectToBackFillServer());
            TATcpSession session = Net.Take(sessions);
            Task<bool> request = Task.Run(() => api.SendSyncRequest(1, Start, End, 9));
            // Waiting for the request packet ensures the connection is dropped while the call is
            // still in flight.
            Net.Take(packets);
            session.CloseConnectToServer();
            Assert.True(request.Wait(10000));
            Assert.False(request.Result);
            server.StopServer();
        }

        [Fact]
        public void ShortDataResponseIsIgnored()
        {
            int port = Net.FreePort();
            TATcpServer server = new TATcpServer("127.0.0.1", port, 4096);
            server.OnServerSessionConnectedEventHandler += s =>
            {
                // A DataResponse of three bytes comes before ServerConnect; the client has to drop
                // it and still complete the connection.
                s.SendBytes((short)BackFillServerPacketTypes.DataResponse, new byte[] { 1, 2, 3 });
                s.SendBytes((short)BackFillServerPacketTypes.ServerConnect, new byte[0]);
            };
            server.StartServer();
            TABackFillServerAPI api = new TABackFillServerAPI("127.0.0.1", port);
            ManualResetEvent connected = new ManualResetEvent(false);
            api.OnServerConnected += () => connected.Set();
            api.ConnectToBackFillServer();
            Assert.True(connected.WaitOne(10000));
            Assert.True(api.IsConnected);
            server.StopServer();
        }
    }
}
