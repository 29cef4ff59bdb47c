/*
 * Holds a session ID and turns it into the payload the TCP server sends to each new client.
 */
using System;
using System.IO;
using System.Net.Sockets;

namespace Transact.Communications.TCP
{
    [Serializable()]
    public class WireSessionID
    {
        #region Private Attributes

        private int _SessionID;

        #endregion

        #region Properties

        public int SessionID { get { return _SessionID; } }

        #endregion


        #region Constructor

        public WireSessionID(int sessionID)
        {
            _SessionID = sessionID;
        }

        /// <summary>
        /// Leaves the ID at 0.
        /// </summary>
        public WireSessionID() { }

        #endregion

        #region Methods

        /// <summary>
        /// BinaryWriter writes the int as four little-endian bytes, so ID 258 becomes {2, 1, 0, 0}.
        /// </summary>
        public byte[] ToArray()
        {
            using (MemoryStream m = new MemoryStream())
            {
                using (BinaryWriter writer = new BinaryWriter(m))
                {
                    writer.Write(_SessionID);
                    return m.ToArray();
                }
            }
        }

        #endregion
    }
}
