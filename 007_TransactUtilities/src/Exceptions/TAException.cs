using System;

namespace Transact.Utilities.Exceptions
{
    /// <summary>
    /// The exception the Transact libraries throw for their own errors.
    /// </summary>
    [Serializable]
    public class TAException : Exception
    {
        public TAException(string message) : base(message)
        {
        }

        public TAException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
