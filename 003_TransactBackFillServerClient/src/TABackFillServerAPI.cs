/*
 * Runs a client for a backfill server over a TCP session and tracks each outstanding request in a
 * list of response holders, looked up by user-defined ID or by server ID. Incoming packets are
 * dispatched by type. A start response binds a server ID to the waiting holder. A data response is
 * decompressed, matched to its holder by server ID, decoded into ticks or minute bars, and
 * acknowledged. An end response removes the holder and signals its event. Async requests hand each
 * chunk to the tick or bar event as it arrives; sync requests block until the end or a disconnect,
 * then raise the event once with everything accumulated.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using Transact.Communications.TCP;
using Transact.Communications;
using Transact.Collections;
using System.Runtime.InteropServices;
using Transact.Utilities.Serialize;
using Transact.Utilities.Compression;
using System.IO;
using Transact.BackfillServer.Common;

namespace Transact.BackFillServer.Client
{
    /// <summary>
    /// Requests can be sent only after ConnectToBackFillServer has succeeded, because every send
    /// method returns false unless the session reports CONNECTED.
    /// </summary>
    public class TABackFillServerAPI
    {
        public delegate void ServerDisConnected(string reason);
        public event ServerDisConnected OnServerDisConnected;
        
        public delegate void ServerConnected();
        public event ServerConnected OnServerConnected;
        
        public delegate void RequestStarted(int reqID, BackFillServerRequestTypes requestType, int numRecs, int chunkSize);
        public event RequestStarted OnRequestStarted;
        
        public delegate void RequestEnded(int reqID, BackFillServerRequestTypes requestType);
        public event RequestEnded OnRequestEnded;
        
        /// <summary>
        /// The queue passed to async handlers is cleared as soon as the handler returns, so
        /// subscribers must copy or drain it inside the callback.
        /// </summary>
        public delegate void TicksCallBack(int reqID, Queue<BackFillCommon.TransferTick> ticksCollection);
        public event TicksCallBack OnTicksCallBack;

        public delegate void MinBarCallBack(int reqID, Queue<BackFillCommon.TransferMinBar> barsCollection);
        public event MinBarCallBack OnMinBarCallBack;
        
        /// <summary>
        /// Holds one holder per request sent from this client, plus any started by the server that
        /// no local request matched. Sync callers wait on the holder's RequestEvent.
        /// </summary>
        private BindingListView<BackFillResponseHolder> _ResponseHolderCollection;

        private string _HostName;
        private int _Port;
        private TATcpSession _Session;

        public string HostName
        {
            get { return _HostName; }
        }
        public int Port
        {
            get { return _Port; }
        }
        
        public TABackFillServerAPI(string hostName, int port)
        {
            _HostName = hostName;
            _Port =port;

            // Only builds the session and wires its handlers; no connection is made until
            // ConnectToBackFillServer.
            _Session = new TATcpSession(_HostName, _Port, 10248);
            _Session.OnNewPacketEventHandler += new TATcpSession.NewPacket(_Session_OnNewPacketEventHandler);
            _Session.OnSessionDisconnectEventHandler += new TATcpSession.SessionDisconnect(_Session_OnSessionDisconnectEventHandler);

            _ResponseHolderCollection = new BindingListView<BackFillResponseHolder>();
        }

        /// <summary>
        /// Setting every holder's event wakes any thread blocked in a SendSyncRequest overload.
        /// Those callers check IsConnected after waking to tell a lost connection from a normal
        /// end. Holders are not removed here; the next ConnectToBackFillServer clears them.
        /// </summary>
        private void _Session_OnSessionDisconnectEventHandler(TATcpSession sender, DisconnectArgs reason)
        {
            //Release the waiters of requests the lost connection ends
            for (int i = 0; i < _ResponseHolderCollection.Count; i++)
                _ResponseHolderCollection[i].RequestEvent.Set();
            if (OnServerDisConnected != null)
                OnServerDisConnected(reason.Reason);
        }

        /// <summary>
        /// The protocol keeps one header per request: the start packet assigns the server ID, then
        /// data chunks arrive, then the end packet releases the request. Packet types not listed in
        /// the switch are ignored.
        /// </summary>
        private void _Session_OnNewPacketEventHandler(TATcpSession sender, TcpRawPacket packet)
        {

            switch ((BackFillServerPacketTypes)packet.PacketType)
            {
                case BackFillServerPacketTypes.ServerConnect:
                    if (OnServerConnected != null)
                        OnServerConnected();
                    break;
                case BackFillServerPacketTypes.StartResponse:
                    BackFillCommon.StartResponsePacket startPacket = (BackFillCommon.StartResponsePacket)
                                 Serializers.RawDeserialize(packet.PacketData, typeof(BackFillCommon.StartResponsePacket));

                    // If no local holder has this user ID, the request was not sent through this
                    // instance, or the list was cleared. A new holder is then built from the
                    // server's request packet so its later data chunks still have a place to go.
                    if (!_ResponseHolderCollection.Exists("UserDefined", startPacket.reqPacket.userDefID))
                    {
                        _ResponseHolderCollection.Add(new BackFillResponseHolder(startPacket.reqPacket));
                    }
                    else
                    {
                        //The oldest request with this id that the server has not started yet
                        BackFillResponseHolder pendingRequest = _ResponseHolderCollection.GetItemCollection("ServerID", 0).GetFirstItem("UserDefined", startPacket.reqPacket.userDefID);
                        pendingRequest.ServerID = startPacket.reqPacket.serverID;
                    }

                    //Let any subs know that a request was started
                    if (OnRequestStarted != null)
                        OnRequestStarted(startPacket.reqPacket.userDefID, (BackFillServerRequestTypes)startPacket.reqPacket.reqType, startPacket.numRecords, startPacket.recsInChunks);
                   

                    break;
                case BackFillServerPacketTypes.EndResponse:
                    BackFillCommon.EndResponsePacket endPacket = (BackFillCommon.EndResponsePacket)
                                                                      Serializers.RawDeserialize(packet.PacketData, typeof(BackFillCommon.EndResponsePacket));

                    //Let any subs know that a request was ended
                    if (OnRequestEnded != null)
                    {
                        // Subscribers are told of the end before the holder is removed and its
                        // waiter released. A sync caller therefore raises its data callback after
                        // OnRequestEnded has already fired.
                        OnRequestEnded(endPacket.reqPacket.userDefID, (BackFillServerRequestTypes)endPacket.reqPacket.reqType);
                    }

                    // The holder is removed before its event is set, so a woken sync caller finds
                    // it gone from the list. A second end packet with the same server ID finds
                    // nothing and does nothing.
                    if (_ResponseHolderCollection.Exists("ServerID", endPacket.reqPacket.serverID))
                    {
                        BackFillResponseHolder pendingRequest = _ResponseHolderCollection.GetFirstItem("ServerID", endPacket.reqPacket.serverID);
                        _ResponseHolderCollection.Remove(pendingRequest);
                        pendingRequest.RequestEvent.Set();
                    }
                   
                    break;
                case BackFillServerPacketTypes.DataResponse:
                    ProcessData(packet);
                    break;
            }
        }
        /// <summary>
        /// The packet layout is an 8-byte uncompressed length followed by compressed bytes. Once
        /// decompressed, the payload is the raw request packet followed by fixed-size records. Any
        /// packet that fails a size check is dropped silently and not acknowledged.
        /// </summary>
        private void ProcessData(TcpRawPacket packet)
        {
            long sizeOfUnCompressData;
            int sizeOfReqPacket = Marshal.SizeOf(default(BackFillCommon.RequestPacket));

            // The checks guarantee at least the 8 length bytes are present. They also guarantee
            // the declared packet size fits inside the buffer, so the copy below cannot overrun.
            if (packet.PacketData == null || packet.PacketData.Length < 8 ||
                packet.PacketSize < 8 || packet.PacketSize > packet.PacketData.Length)
                return;

            //get the a block of memory the size need to hold a request packet
            sizeOfUnCompressData = BitConverter.ToInt64(packet.PacketData, 0);
            // The lower bound keeps the record array length from going negative. The upper bound
            // makes the later casts to int lossless.
            if (sizeOfUnCompressData < sizeOfReqPacket || sizeOfUnCompressData > int.MaxValue)
                return;
            // The compressed part is everything after the length prefix. A PacketSize of exactly 8
            // yields an empty compressed array.
            int compPacketSize = packet.PacketSize - 8;
            byte[] compPacketData = new byte[compPacketSize];
            byte[] reqPacketData = new byte[sizeOfReqPacket];
            //the get a block of memory the size of compressed packet data
            System.Buffer.BlockCopy(packet.PacketData, 8, compPacketData, 0, compPacketSize);
            //uncompressed the packet data;
            byte[] uncompressedPacket = TACompression.UnCompressData(compPacketData, (int)sizeOfUnCompressData);
            // The decompressed result must hold at least the declared length, because the two
            // copies below read exactly that many bytes.
            if (uncompressedPacket == null || uncompressedPacket.Length < sizeOfUnCompressData)
                return;

            // Example: if the request packet marshals to 40 bytes and the header says 1000, the
            // first 40 bytes are the request header and the remaining 960 are records.
            byte[] dataPacket = new byte[sizeOfUnCompressData - sizeOfReqPacket];

            System.Buffer.BlockCopy(uncompressedPacket, 0, reqPacketData, 0, sizeOfReqPacket);
            System.Buffer.BlockCopy(uncompressedPacket, sizeOfReqPacket, dataPacket, 0, ((int)sizeOfUnCompressData) - sizeOfReqPacket);

            //deserialize the request packet
            BackFillCommon.RequestPacket reqPacket = (BackFillCommon.RequestPacket)Serializers.RawDeserialize(reqPacketData, typeof(BackFillCommon.RequestPacket));

            // Chunks whose server ID matches no holder are discarded, but the acknowledgement
            // below is still sent. The reqType decides the decoder; any type other than Ticks is
            // decoded as minute bars.
            if (_ResponseHolderCollection.Exists("ServerID", reqPacket.serverID))
            {
                if (reqPacket.reqType == (int)BackFillServerRequestTypes.Ticks)
                    ProcessTicks(_ResponseHolderCollection.GetFirstItem("ServerID", reqPacket.serverID), dataPacket);
                else
                    Process1MinBars(_ResponseHolderCollection.GetFirstItem("ServerID", reqPacket.serverID), dataPacket);
            }

            //send ack to server that we have recieved the chunk
            _Session.SendBytes((Int16)BackFillClientPacketTypes.ChunkAckRecieved, reqPacketData);
        }

        /// <summary>
        /// Splits the data into consecutive TransferMinBar-sized slices and queues each decoded bar
        /// on the holder. Each data chunk appends to the same queue.
        /// </summary>
        private void Process1MinBars(BackFillResponseHolder holder, byte[] data)
        {
            using (MemoryStream ms = new MemoryStream(data))
            using (BinaryReader br = new BinaryReader(ms))
            {
                int chunkSize = Marshal.SizeOf(default(BackFillCommon.TransferMinBar));
                // Example: with a 24-byte bar struct, 960 bytes yield 40 bars. The loop stops when
                // the stream position reaches the end of the data.
                while (ms.Position < ms.Length)
                {
                    byte[] buffer = br.ReadBytes(chunkSize);
                    BackFillCommon.TransferMinBar bar = (BackFillCommon.TransferMinBar)Serializers.RawDeserialize(buffer, typeof(BackFillCommon.TransferMinBar));
                    holder.BarsCollection.Enqueue(bar);
                }

                //Send the callback with all of the data we have
                switch (holder.ResultType)
                {
                    case ResultTypes.Async:
                        if (OnMinBarCallBack != null)
                        {
                            OnMinBarCallBack(holder.UserDefined, holder.BarsCollection);
                        }
                        // Cleared after the callback, so each async callback sees only the bars
                        // from its own chunk.
                        holder.BarsCollection.Clear();
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Uses the same slicing and delivery scheme as Process1MinBars but with TransferTick-sized
        /// records and the tick queue and event.
        /// </summary>
        private void ProcessTicks(BackFillResponseHolder holder, byte[] data)
        {
            using (MemoryStream ms = new MemoryStream(data))
            using (BinaryReader br = new BinaryReader(ms))
            {
                int chunkSize = Marshal.SizeOf(default(BackFillCommon.TransferTick));
                while (ms.Position < ms.Length)
                {
                    byte[] buffer = br.ReadBytes(chunkSize);
                    BackFillCommon.TransferTick tick = (BackFillCommon.TransferTick)Serializers.RawDeserialize(buffer, typeof(BackFillCommon.TransferTick));
                    holder.TicksCollection.Enqueue(tick);
                }

                // Non-async holders keep their ticks queued for the sync caller, which reads the
                // queue after the end packet arrives.
                switch (holder.ResultType)
                {
                    case ResultTypes.Async:
                        if (OnTicksCallBack != null)
                        {
                            OnTicksCallBack(holder.UserDefined, holder.TicksCollection);
                        }
                        // Clearing after delivery keeps the queue from growing across chunks for
                        // async requests.
                        holder.TicksCollection.Clear();
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Sends a minute-bar request (four int-like arguments) whose chunks are delivered through
        /// OnMinBarCallBack as they arrive. Returns true once the send reports bytes written, not
        /// when data arrives.
        /// </summary>
        public bool SendAsyncRequest(int contractID, long start, long end, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)BackFillServerRequestTypes.MinBars;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Async;
                pkt.ticksInBars = 0;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                // The holder is added before sending, so a fast start response can find it by user
                // ID. If the send fails, the holder stays in the list until the next connect
                // clears it.
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) > 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Sends a tick request. The extra ticksInBar argument is the only thing that separates
        /// this overload from the minute-bar one; it is copied into the packet unchanged.
        /// </summary>
        public bool SendAsyncRequest(int contractID, long start, long end, int ticksInBar, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)BackFillServerRequestTypes.Ticks;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Async;
                pkt.ticksInBars = ticksInBar;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) > 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Sends a minute-bar request and blocks the calling thread until the request ends or the
        /// connection drops. The bars are then handed to OnMinBarCallBack on this thread.
        /// </summary>
        public bool SendSyncRequest(int contractID, long start, long end, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)BackFillServerRequestTypes.MinBars;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Sync;
                pkt.ticksInBars = 0;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) <= 0)
                    return false;

                //Wait for the end event of our request, or the loss of the connection
                holder.RequestEvent.WaitOne();
                // A disconnect also sets the event. Checking the connection here keeps partial
                // data from being reported as a completed request.
                if (!IsConnected)
                    return false;

                if (OnMinBarCallBack != null)
                {
                    // The queue is not cleared here, but the holder has already been removed from
                    // the list by the end handler.
                    OnMinBarCallBack(reqID, holder.BarsCollection);
                }
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Sends a tick request and blocks like the minute-bar sync overload, then delivers all
        /// accumulated ticks through OnTicksCallBack.
        /// </summary>
        public bool SendSyncRequest(int contractID, long start, long end, int ticksinBar, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)BackFillServerRequestTypes.Ticks;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Sync;
                pkt.ticksInBars = ticksinBar;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) <= 0)
                    return false;

                //Wait for the end event of our request, or the loss of the connection
                holder.RequestEvent.WaitOne();
                if (!IsConnected)
                    return false;

                if (OnTicksCallBack != null)
                {
                    OnTicksCallBack(reqID, holder.TicksCollection);
                }
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Sends an async request of any type given by the caller. ticksInBars is always 0 here, so
        /// the tick overload is needed to send a ticks-per-bar value.
        /// </summary>
        public bool SendAsyncRequest(BackFillServerRequestTypes requestType, int contractID, long start, long end, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)requestType;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Async;
                pkt.ticksInBars = 0;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) > 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Sends a sync request of any type. On return, ticks go to OnTicksCallBack and every other
        /// type goes to OnMinBarCallBack, matching how ProcessData chose the decoder.
        /// </summary>
        public bool SendSyncRequest(BackFillServerRequestTypes requestType, int contractID, long start, long end, int reqID)
        {
            if (_Session.SessionStatus == SessionStatusEnums.CONNECTED)
            {
                BackFillCommon.RequestPacket pkt = new BackFillCommon.RequestPacket();
                pkt.contractID = contractID;
                pkt.end = end;
                pkt.reqType = (int)requestType;
                pkt.start = start;
                pkt.userDefID = reqID;
                pkt.resultType = (int)ResultTypes.Sync;
                pkt.ticksInBars = 0;

                //Add to our local response holder, it will contain instances
                //for all requests for 1min bars, and tick requests.
                BackFillResponseHolder holder = new BackFillResponseHolder(pkt);
                _ResponseHolderCollection.Add(holder);

                byte[] reqPacket = Serializers.RawSerialize(pkt);
                //Send the request
                if (_Session.SendBytes((Int16)BackFillClientPacketTypes.BackFillRequest, reqPacket) <= 0)
                    return false;

                //Wait for the end event of our request, or the loss of the connection
                holder.RequestEvent.WaitOne();
                if (!IsConnected)
                    return false;

                // Delivery is chosen by the requested type rather than by what the server sent.
                // This matches ProcessData, which also treats any non-Ticks type as bars.
                if (requestType == BackFillServerRequestTypes.Ticks)
                {
                    if (OnTicksCallBack != null)
                    {
                        OnTicksCallBack(reqID, holder.TicksCollection);
                    }
                }
                else
                {
                    if (OnMinBarCallBack != null)
                    {
                        OnMinBarCallBack(reqID, holder.BarsCollection);
                    }
                }
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Clears every holder before connecting, so requests from an earlier session are
        /// forgotten. Any sync caller still blocked on a cleared holder has already been released
        /// by the disconnect handler. Returns true only if the session reports CONNECTED right
        /// after the connect call.
        /// </summary>
        public bool ConnectToBackFillServer()
        {
            _ResponseHolderCollection.Clear();
            if (_Session.ConnectToServer() == SessionStatusEnums.CONNECTED)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Reads the session status on every call; every send method and the post-wait check in the
        /// sync overloads use this same test.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                return _Session.SessionStatus == SessionStatusEnums.CONNECTED;
            }
        }
    }
    
}
