/*
 * Check that the raw serializer turns wire structs into bytes and back without loss, and that a
 * serialized order crosses a TCP session as a packet of type msgOrder. Order builds a structOrder
 * with fixed values and the given symbol, so two calls with the same symbol compare equal field
 * for field.
 */
using System.Collections.Concurrent;
using Transact.Communications.TCP;
using Transact.Utilities;
using Transact.Utilities.Serialize;
using Transact.WireTypes;
using Xunit;

namespace Transact.Tests
{
    public class WireTypeTests
    {
        static structOrder Order(string symbol)
        {
            structOrder order = new structOrder();
            order.accountID = 12;
            order.contractID = 345;
            order.orderStatus = enumOrderStatus.Working;
            order.orderType = enumOrderTypes.Limit;
            order.restrictions = enumOrderRestrictions.FillOrKill;
            order.buy = true;
            order.qty = 5;
            order.price = 10125;
            order.symbol = symbol;
            order.exchangeOrderNumber = "X-1";
            return order;
        }

        [Fact]
        public void StructsComeBackFieldForField()
        {
            structOrder order = Order("ESZ6");
            structOrder back = (structOrder)Serializers.RawDeserialize(Serializers.RawSerialize(order), typeof(structOrder));
            // Assert.Equal on structs compares every field, so any field lost or altered in the
            // round trip fails here.
            Assert.Equal(order, back);

            structDepthDetailDef depth = new structDepthDetailDef();
            // Each depth array holds ten elements, and the distinct first and last values check
            // that both ends survive.
            depth.bidPrices = new[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10 };
            depth.bidSizes = new int[10];
            depth.askPrices = new int[10];
            depth.askSizes = new[] { 9, 9, 9, 9, 9, 9, 9, 9, 9, 42 };
            structDepthDetailDef depthBack = (structDepthDetailDef)Serializers.RawDeserialize(Serializers.RawSerialize(depth), typeof(structDepthDetailDef));
            Assert.Equal(depth.bidPrices, depthBack.bidPrices);
            Assert.Equal(depth.askSizes, depthBack.askSizes);

            string longSymbol = new string('S', 60);
            structOrder cut = (structOrder)Serializers.RawDeserialize(Serializers.RawSerialize(Order(longSymbol)), typeof(structOrder));
            // A 60-character symbol comes back as only its first 49 characters, so a longer symbol
            // is cut rather than rejected.
            Assert.Equal(longSymbol.Substring(0, 49), cut.symbol);
        }

        [Fact]
        public void OrderTravelsAsMsgOrderPacket()
        {
            int port = Net.FreePort();
            var sessions = new BlockingCollection<TATcpSession>();
            var packets = new BlockingCollection<TcpRawPacket>();
            TATcpServer server = Net.StartServer(port, sessions, packets);
            TATcpSession client = new TATcpSession("127.0.0.1", port, 4096);
            client.ConnectToServer();
            Net.Take(sessions);

            // The packet type is the msgOrder value cast to short, and the data is the serialized
            // struct.
            client.SendBytes((short)msgID.msgOrder, Serializers.RawSerialize(Order("NQH7")));
            TcpRawPacket packet = Net.Take(packets);
            Assert.Equal((int)msgID.msgOrder, packet.PacketType);
            // A second order built with the same symbol gives a value to compare the decoded
            // packet against.
            Assert.Equal(Order("NQH7"), (structOrder)Serializers.RawDeserialize(packet.PacketData, typeof(structOrder)));
            client.CloseConnectToServer();
            server.StopServer();
        }
    }
}
