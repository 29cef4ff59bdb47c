/*
 * Runs one example of the Transact libraries, chosen by the first argument, and returns 0 on
 * success or 1 for a usage message or an unreachable back-fill server. The tcp and order cases
 * send bytes through a local TCP server and session via Exchange. The collections case sorts,
 * groups and filters a BindingListView of Trade. The backfill case connects to a back-fill server
 * and makes one sync request and then one async request.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Transact.BackFillServer.Client;
using Transact.BackfillServer.Common;
using Transact.Collections;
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
            // With no arguments the switch sees the empty string and falls through to the usage
            // message.
            switch (args.Length > 0 ? args[0] : "")
            {
                case "tcp":
                    // Sends three bytes as packet type 1 and prints the packet as the server's
                    // session received it, with its data shown as hyphen-separated hex pairs.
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
                    // The order travels as its marshalled bytes under the msgOrder packet type and
                    // is rebuilt with the same struct type, so both ends depend on the same
                    // structOrder layout.
                    TcpRawPacket orderPacket = Exchange((short)msgID.msgOrder, Serializers.RawSerialize(order));
                    structOrder received = (structOrder)Serializers.RawDeserialize(orderPacket.PacketData, typeof(structOrder));
                    // The packet type is cast back to msgID so it prints as its enum name.
                    Console.WriteLine("{0}: account {1} {2} {3} {4} {5} @ {6} ({7})", (msgID)orderPacket.PacketType, received.accountID,
                        received.buy ? "buys" : "sells", received.qty, received.symbol, received.orderType, received.price, received.orderStatus);
                    return 0;
                case "collections":
                    BindingListView<Trade> trades = new BindingListView<Trade>();
                    trades.Add(new Trade("NQH7", "Sell", 2));
                    trades.Add(new Trade("ESZ6", "Buy", 5));
                    trades.Add(new Trade("NQH7", "Buy", 1));
                    trades.Add(new Trade("ESZ6", "Sell", 4));
                    trades.SortFields = "Symbol, Qty";
                    Print("sorted by symbol and quantity", trades);
                    Console.WriteLine("grouped by symbol:");
                    foreach (AggregateView<Trade> group in trades.CreateAggregateView("Symbol", "Qty", "Qty").GetAggregateCollection(true))
                        Console.WriteLine("  {0}: {1} trades, quantity {2}", group.FieldValue, group.Count, group.SummedField);
                    ((IBindingListView)trades).Filter = "Side = \"Buy\"";
                    Print("filtered to buys", trades);
                    return 0;
                case "backfill":
                    // The backfill case needs args[1] and a numeric args[2]; if either is missing
                    // or args[2] is not a number, this throws before any connection is made.
                    return BackFill(args[1], int.Parse(args[2]));
                default:
                    Console.WriteLine("usage: Transact.Example tcp | order | collections | backfill host port");
                    return 1;
            }
        }

        /// <summary>
        /// One sync request for the day's one-minute bars of contract 1, then one async request for
        /// its ticks.
        /// </summary>
        static int BackFill(string host, int port)
        {
            const long start = 20261215000000, end = 20261215235959;
            TABackFillServerAPI api = new TABackFillServerAPI(host, port);
            ManualResetEvent connected = new ManualResetEvent(false), ended = new ManualResetEvent(false);
            // The handler is attached before connecting, so a connect notice that arrives at once
            // still sets the event. The wait below gives up after ten seconds.
            api.OnServerConnected += () => connected.Set();
            if (!api.ConnectToBackFillServer() || !connected.WaitOne(10000))
            {
                Console.WriteLine("no back-fill server at {0}:{1}", host, port);
                return 1;
            }

            // The bar handler is attached before SendSyncRequest so it is in place for the
            // results. Peek reads the first bar without removing it, and throws on an empty queue.
            api.OnMinBarCallBack += (id, bars) =>
            {
                BackFillCommon.TransferMinBar bar = bars.Peek();
                Console.WriteLine("request {0}: {1} bars, first {2} O {3} H {4} L {5} C {6} V {7}", id, bars.Count, bar.time, bar.open, bar.high, bar.low, bar.close, bar.volume);
            };
            api.SendSyncRequest(1, start, end, 1);

            api.OnRequestStarted += (id, type, count, chunk) => Console.WriteLine("request {0}: {1} {2} in chunks of {3}", id, count, type, chunk);
            api.OnTicksCallBack += (id, ticks) =>
            {
                BackFillCommon.TransferTick tick = ticks.Peek();
                Console.WriteLine("request {0}: chunk of {1} ticks, first {2} {3} x {4}", id, ticks.Count, tick.time, tick.price, tick.volume);
            };
            // Only the async request's end sets ended. If it never comes, the wait returns after
            // ten seconds and the process exits anyway.
            api.OnRequestEnded += (id, type) => ended.Set();
            api.SendAsyncRequest(1, start, end, 0, 2);
            ended.WaitOne(10000);
            // The API has no disconnect, and its session's reader thread would keep the process up.
            Environment.Exit(0);
            return 0;
        }

        static void Print(string title, BindingListView<Trade> trades)
        {
            Console.WriteLine(title + ":");
            foreach (Trade trade in trades)
                Console.WriteLine("  {0} {1} {2}", trade.Symbol, trade.Side, trade.Qty);
        }

        /// <summary>
        /// Starts a server on 127.0.0.1, connects a session to it, sends one packet from the
        /// session and returns the packet as the server received it.
        /// </summary>
        static TcpRawPacket Exchange(short packetType, byte[] data)
        {
            // Binding to port 0 lets the system pick a free port; the port number is read and then
            // released so the server can listen on it.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            TcpRawPacket received = null;
            ManualResetEvent accepted = new ManualResetEvent(false), arrived = new ManualResetEvent(false);
            TATcpServer server = new TATcpServer("127.0.0.1", port, 4096);
            // The session's packet handler is attached inside the connect handler, before accepted
            // is set, so it is in place when the main thread sends after its wait.
            server.OnServerSessionConnectedEventHandler += s =>
            {
                s.OnNewPacketEventHandler += (sender, p) => { received = p; arrived.Set(); };
                accepted.Set();
            };
            server.StartServer();

            TATcpSession session = new TATcpSession("127.0.0.1", port, 4096);
            session.ConnectToServer();
            // Each wait gives up after ten seconds. If no packet arrives in time, received is
            // still null and null is returned.
            accepted.WaitOne(10000);
            session.SendBytes(packetType, data);
            arrived.WaitOne(10000);
            // The connection closes only after arrived is set or the wait times out, so on success
            // the handler has already stored the packet.
            session.CloseConnectToServer();
            server.StopServer();
            return received;
        }
    }

    /// <summary>
    /// A plain item for the collections example; sort, group and filter fields name its public
    /// properties by string.
    /// </summary>
    public class Trade
    {
        public Trade(string symbol, string side, int qty)
        {
            Symbol = symbol;
            Side = side;
            Qty = qty;
        }

        public string Symbol { get; set; }
        public string Side { get; set; }
        public int Qty { get; set; }
    }
}
