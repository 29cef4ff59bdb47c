/*
 * Enumerations for an order's status, its type and its fill restriction, and the decimal or
 * fractional price format codes.
 */
namespace Transact.Utilities
{
    public enum enumOrderStatus
    {
        /// <summary>
        /// New is 0, so an order whose status is never set reads as New.
        /// </summary>
        New,
        Working,
        PartiallyFilled,
        Filled,
        Cancelled,
        Rejected
    }

    public enum enumOrderTypes
    {
        Market,
        Limit,
        Stop,
        StopLimit
    }

    public enum enumOrderRestrictions
    {
        None,
        ImmediateOrCancel,
        FillOrKill
    }
}

namespace Transact.PriceConverter
{
    public static class TransactPriceConverter
    {
        public enum enumPriceFormatCodes
        {
            Decimal,
            Fractional
        }
    }
}
