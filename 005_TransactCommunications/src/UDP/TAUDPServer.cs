/*
 * Sends UDP datagrams from one local socket to endpoints registered under unique names.
 * StartUDPServer creates that socket, so it must run before any send or ShutdownServer.
 * AddEndPoint may run at any time, and SendPacket looks an endpoint up by name and sends the whole
 * byte array as one datagram.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using Transact.Utilities.Exceptions;

namespace Transact.Communications.UDP
{
    public class TAUDPServer
    {
        #region Members

        private UdpClient _Client;
        private List<UDPEndPoints> _EndPoints;
        private string _BindAddress;
        private int _SendBufferSize;

        #endregion

        #region Properties

        /// <summary>
        /// Returns the list itself, so entries added through it bypass the name check in
        /// AddEndPoint.
        /// </summary>
        public List<UDPEndPoints> GetEndPointMap { get { return (_EndPoints); } }

        public string BindAddress 
        {
            get { return _BindAddress; }
            set { _BindAddress = value; }
        }

        #endregion

        #region Constructor

        public TAUDPServer(string bindAddress, int sendBufferSize)
        {
            _BindAddress = bindAddress;
            _SendBufferSize = sendBufferSize;
            _EndPoints = new List<UDPEndPoints>();
        }

        #endregion

        #region Internal Methods

        private bool InitUDPServer()
        {
            IPAddress[] iaSocketAddress = Dns.GetHostAddresses(_BindAddress);
            if (iaSocketAddress.Length >= 1)
            {
                // Port 0 lets the system pick a free local port; the first resolved address
                // becomes the local bind address.
                IPEndPoint anyIP = new IPEndPoint(iaSocketAddress[0], 0);
                _Client = new UdpClient(anyIP);
                _Client.Client.SendBufferSize = _SendBufferSize;
                // Multicast datagrams sent from here may cross up to 12 router hops.
                _Client.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 12);
                _Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
                // Sets the IP don't-fragment flag, so routers do not split a datagram larger than
                // the path allows.
                _Client.DontFragment = true;
                return (true);
            }
            else
                return (false);
        }

        #endregion

        #region Methods

        public bool StartUDPServer()
        {
            return(InitUDPServer());
        }

        public void ShutdownServer()
        {
            _Client.Close();
        }

        public bool AddEndPoint(string name, string address, int port)
        {
            bool epCreated = false;

            // Names match exactly and case-sensitively; a duplicate name keeps the existing entry
            // and returns false.
            if (_EndPoints.Exists(delegate(UDPEndPoints ep) { return (ep.Name == name); }) == false)
            {
                UDPEndPoints newEP = new UDPEndPoints(name, address, port);
                _EndPoints.Add(newEP);
                epCreated = true;
            }

            return(epCreated);
        }

        private int SendPacket(IPEndPoint endPoint, byte[] data)
        {
            return(_Client.Send(data, data.Length, endPoint));
        }

        public int SendPacket(string name, byte[] data)
        {
            if (_EndPoints.Exists(delegate(UDPEndPoints ep) { return (ep.Name == name); }))
            {
                // Returns the byte count UdpClient.Send reports; an unknown name throws
                // TAException instead.
                return(SendPacket(_EndPoints.Find(delegate(UDPEndPoints ep) { return (ep.Name == name); }).EndPoint , data));
            }
            else
            {
                throw new TAException(String.Format("Endpoint: {0} does not exist.", name));
            }
        }

        #endregion
    }
}
