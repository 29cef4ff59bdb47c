/*
 * Defines the numeric message codes and fixed-layout structures exchanged over the wire. Enum
 * codes come implicitly from declaration order starting at zero. The structs use sequential layout
 * with fixed-size inline arrays and strings, so each marshals to a constant size.
 */
using System.Runtime.InteropServices;
using Transact.PriceConverter;
using Transact.Utilities;

namespace Transact.WireTypes
{
	#region Wire Messaging Protocol

	/// <summary>
	/// Codes count up from msgEmpty = 0, so msgLogon is 1 and msgCancelQuery is 55; inserting or
	/// reordering members renumbers every later code.
	/// </summary>
	public enum msgID
	{
		msgEmpty,
		msgLogon,
		msgLogoff,
		msgSubscribe,
		msgUnsubscribe,
		msgOrder,
		msgModify,
		msgCancel,
		msgLogonResponse,
		msgLogoffResponse,
		msgSubscribeResponse,
		msgUnsubscribeResponse,
		msgOrderResponse,
		msgModifyResponse,
		msgCancelResponse,
		msgFill,
		msgPrice,
		msgSystemLogonUsingFullAccount,
		msgSystemLogonUsingFullAccountResponse,
		msgSystemLogoff,
		msgUnlockAccount,
		msgUnlockAccountResponse,
		msgNotifyRiskViolation,
		msgNotifyRiskViolationResponse,
		msgLiquidateAccount,
		msgLiquidateAccountResponse,
		msgAccountPnl,
		msgAccountPnlResponse,
		msgCancelAllAccountOrders,
		msgCancelAllAccountOrdersResponse,
		msgLockoutAccount,
		msgLockoutAccountResponse,
		msgDispatchServerBasicInfoResponse,
		msgServerControl,
		msgAdminServerBasicInfoResponse,
		msgPriceServerBasicInfoResponse,
		msgPnlServerBasicInfoResponse,
		msgOrderServerBasicInfoResponse,
		msgStartUpExchange,
		msgRequestForExchange,
		msgOpenOrder,
		msgRiskPnlUpdateResponse,
		msgLog,
		msgRiskServerControl,
		msgKillServerHost,
		msgAdminServerAdvInfoResponse,
		msgDispatchServerAdvInfoResponse,
		msgOrderServerAdvInfoResponse,
		msgPriceServerAdvInfoResponse,
		msgPriceServerAdvContractResponse,
		msgGetPriceForContract,
		msgGetPriceForContractResponse,
		msgMonitor,
		msgTickQueryResponse,
		msgTickQuery,
		msgCancelQuery
	}
	#endregion

	#region UDP Wire Messaging Protocol
	/// <summary>
	/// UDPLogon is 0 and UDPKeepAlive is 1, numbered separately from msgID.
	/// </summary>
	public enum msgUDPID
	{
		UDPLogon,
		UDPKeepAlive
	}
	#endregion

	#region Order Structures

	#region structDepthDetailDef
	[StructLayout(LayoutKind.Sequential)]
	public struct structDepthDetailDef
	{
		/// <summary>
		/// Each of the four arrays marshals inline as ten ints, so the struct is 160 bytes.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public int[] bidPrices;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public int[] bidSizes;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public int[] askPrices;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
		public int[] askSizes;
	}
	#endregion

	[StructLayout(LayoutKind.Sequential)]
	public struct structOrder
	{
		public int accountID;
		public int exchangeID;
		public int contractID;
		public TransactPriceConverter.enumPriceFormatCodes priceFormat;
		public enumOrderStatus orderStatus;
		public int orderID;
		public int fillID;
		public int originalOrderID;
		public enumOrderTypes orderType;
		public enumOrderRestrictions restrictions;
		/// <summary>
		/// Marshals by default as a four-byte Win32 BOOL.
		/// </summary>
		public bool buy;
		public int qty;
		public int originalQuantity;
		public int remainingQuantity;
		public int price;
		public int stopPrice;
		public int fillTime;
		public int timeSent;
		public int fillPrice;
		/// <summary>
		/// ByValTStr reserves 50 characters including the terminating null, so at most 49
		/// characters survive marshaling.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 50)]
		public string symbol;
		
		/// <summary>
		/// Same fixed buffer as symbol, so longer values are cut to 49 characters.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 50)]
		public string exchangeOrderNumber;
	}
	#endregion Order Structures
}
