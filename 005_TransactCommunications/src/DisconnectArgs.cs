/*
 * Carries the details of a disconnect as read-only values: a reason text, a TcpErrorCodes value
 * and, when the disconnect came from a caught exception, that exception.
 */
using System;

namespace Transact.Communications
{
    public class DisconnectArgs
    {
        #region Private Members/Attributes
        private Exception _ExceptionHandled;
        private string _Reason;
        private TcpErrorCodes _ErrorCode;
        #endregion

        #region Properties

        public Exception ExceptionHandled { get { return _ExceptionHandled; } }
        public string Reason { get { return _Reason; } }
        public TcpErrorCodes ErrorCode { get { return _ErrorCode; } }

        #endregion

        #region Constructors
        
        public DisconnectArgs(Exception exceptionHandled, string reason, TcpErrorCodes errorCode)
        {
            _ExceptionHandled = exceptionHandled;
            _Reason = reason;
            _ErrorCode = errorCode;
        }

        /// <summary>
        /// Used when no exception is involved; ExceptionHandled then reads null.
        /// </summary>
        public DisconnectArgs(string reason, TcpErrorCodes errorCode)
        {
            _Reason = reason;
            _ErrorCode = errorCode;
            _ExceptionHandled = null;
        }

        #endregion

        #region System Overrides

        /// <summary>
        /// Leaves out the exception; a reason of "peer closed" gives "Reason(peer closed) Code("
        /// followed by the enum member's name and ")".
        /// </summary>
        public override string ToString()
        {
            return "Reason(" + _Reason + ") Code(" + _ErrorCode.ToString() + ")";
        }

        #endregion
    }
}
