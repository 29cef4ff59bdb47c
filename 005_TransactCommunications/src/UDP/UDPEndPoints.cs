/*
 * Holds a named UDP target and the IPEndPoint built from its address and port.
 */
using System.Net;

namespace Transact.Communications.UDP
{
    public class UDPEndPoints
    {
        string _Name;
        public string Name {
            get { return _Name; }
            set { _Name = value; }
        }

        string _Address;
        public string Address {
            get { return _Address; }
            set { _Address = value; }
        }


        int _Port;
        public int Port
        {
            get { return _Port; }
            set { _Port = value; }
        }

        IPEndPoint _EndPoint;
        public IPEndPoint EndPoint {
            get { return _EndPoint; }
            set { _EndPoint = value; }
        }
	
        public override string ToString()
        {
            return "Address(" + _Address + ") Port(" + _Port.ToString() + ")";
        }

        /// <summary>
        /// The address must be an IP literal, because IPAddress.Parse throws FormatException on a
        /// host name. EndPoint is built once here, so later changes to Address or Port leave it
        /// unchanged while ToString shows the new values.
        /// </summary>
        public UDPEndPoints(string name, string address, int port)
        {
            _Name = name;
            _Address = address;
            _Port = port;
            _EndPoint = new IPEndPoint(IPAddress.Parse(_Address), _Port);
        }
    }
}
