using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Transact.Communications.UDP
{
    public class TAUDPDirectClient
    {
        #region Events

        public delegate void NewPacket(TAUDPDirectClient sender, byte[] packet);
        public event NewPacket OnNewPacketEventHandler;

        #endregion
        #region Private Members

        private string _remoteAddress;
        private int _connectionPort;
        private Thread _SocketReaderThread;
        private Socket _Client = null;
        private byte[] byteData = new byte[1024];
        private int _BufferSize;
        private EndPoint _HostIPEndPoint;
        private EndPoint _LocalIPEndPoint;
        private bool _Connected;

        #endregion
        #region Properties

        public int BufferSize
        {
            get
            {
                return _BufferSize;
            }
            set
            {
                _BufferSize = value;
                _Client.ReceiveBufferSize = _BufferSize;
            }
        }

        #endregion

        #region Constructor

        public TAUDPDirectClient(string remoteAddress, int connectionPort)
        {
            _remoteAddress = remoteAddress;
            _connectionPort = connectionPort;
            _BufferSize = 20480;
            Init();
        }

        public TAUDPDirectClient(string remoteAddress, int connectionPort, int bufferSize)
        {
            _remoteAddress = remoteAddress;
            _connectionPort = connectionPort;
            _BufferSize = bufferSize;
            Init();
        }

        /// <summary>
        /// The remote name must resolve to at least one IPv4 address and only the first is used;
        /// without one the endpoint constructor throws.
        /// </summary>
        private void Init()
        {
            //create the udp socket..
            _Client = new Socket(AddressFamily.InterNetwork,
                SocketType.Dgram, ProtocolType.Udp);
            _Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
            _Client.SendBufferSize = _BufferSize;
            IPAddress[] iaSocketAddress = Dns.GetHostAddresses(_remoteAddress);
            // The local endpoint takes the first local IPv4 address and reuses the remote port;
            // the socket is IPv4, so both ends take the first IPv4 address of their name.
            IPHostEntry thisHost = Dns.GetHostEntry(Dns.GetHostName());
            _HostIPEndPoint = new IPEndPoint(Array.Find(iaSocketAddress, a => a.AddressFamily == AddressFamily.InterNetwork), _connectionPort);
            _LocalIPEndPoint = new IPEndPoint(Array.Find(thisHost.AddressList, a => a.AddressFamily == AddressFamily.InterNetwork), _connectionPort);
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Each completed receive hands the filled buffer to listeners and then arms the next
        /// receive, so packets keep flowing until the socket is closed.
        /// </summary>
        private void onReceive(IAsyncResult ar)
        {
            try
            {
                // After Stop closes the socket the pending receive ends with
                // ObjectDisposedException; returning here ends the receive chain. The datagram is
                // handed on cut to the bytes received.
                Array.Resize(ref byteData, _Client.EndReceiveFrom(ar, ref _HostIPEndPoint));
                if (OnNewPacketEventHandler != null)
                    OnNewPacketEventHandler(this, byteData);
            }
            catch (ObjectDisposedException)
            {
                return;
            }
            catch (SocketException)
            {
                // A datagram too long for the buffer, or a reset from an earlier send, loses only
                // that datagram.
            }
            // A fresh buffer is allocated so the array already handed to listeners is not
            // overwritten by the next packet.
            byteData = new byte[1024];
            // ReceiveFrom rewrites _HostIPEndPoint with the sender's address, so later sends go to
            // whoever sent last.
            try
            {
                _Client.BeginReceiveFrom(byteData, 0, byteData.Length, SocketFlags.None,
                    ref _HostIPEndPoint, new AsyncCallback(onReceive), _HostIPEndPoint);
            }
            catch (ObjectDisposedException)
            {
                // Stop closed the socket.
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns false only if binding or arming the first receive throws; the outcome of later
        /// receives is not reported. A socket that has not sent yet is bound to the local endpoint.
        /// </summary>
        public bool Start()
        {
            bool Success = true;
            try
            {
                _Connected = true;

                if (!_Client.IsBound)
                    _Client.Bind(_LocalIPEndPoint);
                _Client.BeginReceiveFrom(byteData, 0, byteData.Length, SocketFlags.None,
                    ref _HostIPEndPoint, new AsyncCallback(onReceive), _HostIPEndPoint);
            }
            catch
            {
                Success = false;
                _Connected = false;
            }
            return Success;
        }

        public void Stop()
        {
            _Connected = false;
            _Client.Close();
        }

        private void onSend(IAsyncResult ar)
        {
            try
            {
                _Client.EndSend(ar);
            }
            catch (ObjectDisposedException)
            {
                //UDPClient connection broken!!!!
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The id goes out as its four native-order bytes from BitConverter; send errors are
        /// swallowed in both modes.
        /// </summary>
        public void SendSolicitedUDPPacket(int id, bool async)
        {
            byte[] data;
            data = BitConverter.GetBytes(id);
            try
            {
                if (!async)
                {
                    _Client.SendTo(data, _HostIPEndPoint);
                }
                else
                {
                    _Client.BeginSendTo(data, 0, data.Length, SocketFlags.None,
                        _HostIPEndPoint, new AsyncCallback(onSend), null);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Blocking alternative to the callback chain; it reuses one buffer, so listeners must copy
        /// data before the next read.
        /// </summary>
        private void ReceiveDataThreadProc()
        {
            byte[] data = new byte[1024];

            while (_Connected)
            {
                try
                {
                    _Client.ReceiveFrom(data, ref _HostIPEndPoint);
                    if (OnNewPacketEventHandler != null)
                        OnNewPacketEventHandler(this, data);
                }
                catch
                {
                    // Any receive failure, including the socket being closed, ends the loop.
                    _Connected = false;
                }
            }
        }

        #endregion
    }
}
