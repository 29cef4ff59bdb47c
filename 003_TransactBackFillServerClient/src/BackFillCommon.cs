using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace Transact.BackfillServer.Common
{
    /// <summary>
    /// The packets client and back-fill server exchange, as sequential structs sent as their
    /// marshalled bytes.
    /// </summary>
    public class BackFillCommon
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct RequestPacket
        {
            public int contractID;
            public long start;
            public long end;
            public int reqType;
            public int userDefID;
            public int resultType;
            public int ticksInBars;
            public int serverID;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct StartResponsePacket
        {
            public RequestPacket reqPacket;
            public int numRecords;
            public int recsInChunks;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct EndResponsePacket
        {
            public RequestPacket reqPacket;
        }

        /// <summary>
        /// Times are written as yyyyMMddHHmmss numbers, the form requests give start and end in.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct TransferTick
        {
            public long time;
            public double price;
            public int volume;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct TransferMinBar
        {
            public long time;
            public double open;
            public double high;
            public double low;
            public double close;
            public int volume;
        }
    }

    public enum BackFillServerRequestTypes
    {
        Ticks,
        MinBars
    }

    /// <summary>
    /// Packet types the server sends; they stay clear of the reserved 254 and 255.
    /// </summary>
    public enum BackFillServerPacketTypes
    {
        ServerConnect = 1,
        StartResponse,
        EndResponse,
        DataResponse
    }

    public enum BackFillClientPacketTypes
    {
        BackFillRequest = 1,
        ChunkAckRecieved
    }

    public enum ResultTypes
    {
        Async,
        Sync
    }

    /// <summary>
    /// What the client keeps of one request until it ends: its ids, how results are handed on,
    /// and the records gathered so far.
    /// </summary>
    public class BackFillResponseHolder
    {
        public BackFillResponseHolder(BackFillCommon.RequestPacket request)
        {
            UserDefined = request.userDefID;
            ServerID = request.serverID;
            ResultType = (ResultTypes)request.resultType;
        }

        public int UserDefined { get; private set; }
        public int ServerID { get; set; }
        public ResultTypes ResultType { get; private set; }
        public ManualResetEvent RequestEvent { get; } = new ManualResetEvent(false);
        public Queue<BackFillCommon.TransferMinBar> BarsCollection { get; } = new Queue<BackFillCommon.TransferMinBar>();
        public Queue<BackFillCommon.TransferTick> TicksCollection { get; } = new Queue<BackFillCommon.TransferTick>();
    }
}
