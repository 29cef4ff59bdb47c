// Stand-in for the back-fill server, which can't be had here. It answers the packets that
// TABackFillServerAPI sends, with ticks and one-minute bars read from backfill.csv beside it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Threading;
using Transact.BackfillServer.Common;
using Transact.Communications.TCP;
using Transact.Utilities.Serialize;

namespace BackFillServer
{
    class Program
    {
        const int RecordsPerChunk = 25;
        static int _LastServerID;

        /// <summary>
        /// Usage: BackFillServer port. Listens on 127.0.0.1 until stopped.
        /// </summary>
        static int Main(string[] args)
        {
            TATcpServer server = new TATcpServer("127.0.0.1", int.Parse(args[0]), 10248);
            server.OnServerSessionConnectedEventHandler += session =>
            {
                session.OnNewPacketEventHandler += OnPacket;
                session.SendBytes((short)BackFillServerPacketTypes.ServerConnect, new byte[0]);
            };
            if (!server.StartServer())
            {
                Console.WriteLine(server.LastExceptionMessage);
                return 1;
            }
            Console.WriteLine("listening on 127.0.0.1:" + args[0]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        static void OnPacket(TATcpSession session, TcpRawPacket packet)
        {
            // Chunk acknowledgements need no answer.
            if (packet.PacketType != (int)BackFillClientPacketTypes.BackFillRequest)
                return;
            BackFillCommon.RequestPacket request = (BackFillCommon.RequestPacket)Serializers.RawDeserialize(packet.PacketData, typeof(BackFillCommon.RequestPacket));
            request.serverID = Interlocked.Increment(ref _LastServerID);
            byte[] requestBytes = Serializers.RawSerialize(request);
            List<byte[]> records = ReadRecords(request);

            BackFillCommon.StartResponsePacket start = new BackFillCommon.StartResponsePacket();
            start.reqPacket = request;
            start.numRecords = records.Count;
            start.recsInChunks = RecordsPerChunk;
            session.SendBytes((short)BackFillServerPacketTypes.StartResponse, Serializers.RawSerialize(start));

            for (int first = 0; first < records.Count; first += RecordsPerChunk)
            {
                // A chunk is the request followed by its records, deflated behind the 8-byte
                // uncompressed length.
                MemoryStream plain = new MemoryStream();
                plain.Write(requestBytes, 0, requestBytes.Length);
                for (int i = first; i < Math.Min(first + RecordsPerChunk, records.Count); i++)
                    plain.Write(records[i], 0, records[i].Length);
                MemoryStream chunk = new MemoryStream();
                chunk.Write(BitConverter.GetBytes(plain.Length), 0, 8);
                using (DeflateStream deflate = new DeflateStream(chunk, CompressionMode.Compress, true))
                    plain.WriteTo(deflate);
                session.SendBytes((short)BackFillServerPacketTypes.DataResponse, chunk.ToArray());
            }

            BackFillCommon.EndResponsePacket end = new BackFillCommon.EndResponsePacket();
            end.reqPacket = request;
            session.SendBytes((short)BackFillServerPacketTypes.EndResponse, Serializers.RawSerialize(end));
        }

        /// <summary>
        /// The marshalled records of the requested kind and contract with start &lt;= time &lt;= end.
        /// </summary>
        static List<byte[]> ReadRecords(BackFillCommon.RequestPacket request)
        {
            string kind = request.reqType == (int)BackFillServerRequestTypes.Ticks ? "T" : "B";
            List<byte[]> records = new List<byte[]>();
            foreach (string line in File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "backfill.csv")))
            {
                string[] f = line.Split(',');
                if (f[0] != kind || int.Parse(f[1]) != request.contractID)
                    continue;
                long time = long.Parse(f[2]);
                if (time < request.start || time > request.end)
                    continue;
                if (kind == "T")
                {
                    BackFillCommon.TransferTick tick = new BackFillCommon.TransferTick();
                    tick.time = time;
                    tick.price = double.Parse(f[3], CultureInfo.InvariantCulture);
                    tick.volume = int.Parse(f[4]);
                    records.Add(Serializers.RawSerialize(tick));
                }
                else
                {
                    BackFillCommon.TransferMinBar bar = new BackFillCommon.TransferMinBar();
                    bar.time = time;
                    bar.open = double.Parse(f[3], CultureInfo.InvariantCulture);
                    bar.high = double.Parse(f[4], CultureInfo.InvariantCulture);
                    bar.low = double.Parse(f[5], CultureInfo.InvariantCulture);
                    bar.close = double.Parse(f[6], CultureInfo.InvariantCulture);
                    bar.volume = int.Parse(f[7]);
                    records.Add(Serializers.RawSerialize(bar));
                }
            }
            return records;
        }
    }
}
