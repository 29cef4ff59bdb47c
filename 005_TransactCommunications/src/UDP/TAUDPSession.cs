/*
 * Receives multicast datagrams for one group: ConnectToServer resolves ServerAddress, binds a
 * UdpClient to the first IPv4 address of BindAddress on ServerPort, joins the group and starts a
 * reader thread. That thread blocks in Receive and hands each datagram to OnNewPacketEventHandler
 * for as long as _SessionStatus is CONNECTED. Any read error goes through FireDisconnectEvent,
 * which sets the status, closes the socket through InternalCloseConnectionToServer and then raises
 * the disconnect event; that status change is what ends the read loop. Subscribe to the events
 * before ConnectToServer, and close or dispose when done.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Transact.Communications.UDP
{
	public class TAUDPSession: IDisposable
	{
		public delegate void NewPacket(TAUDPSession sender, byte[] packet);
		public delegate void SessionConnected(TAUDPSession sender);
		public delegate void SessionDisconnect(TAUDPSession sender, DisconnectArgs reason);		
		public event TAUDPSession.NewPacket OnNewPacketEventHandler;
		public event TAUDPSession.SessionConnected OnSessionConnectedEventHandler;
		public event TAUDPSession.SessionDisconnect OnSessionDisconnectEventHandler;

		private string _BindAddress;
		internal UdpClient _Client;
        private string _ServerAddress;
        private int _ServerPort;
        private System.Net.IPAddress[] _IpAddress;
		private SessionStatusEnums _SessionStatus;
		private Thread _SocketReaderThread;
		internal AutoResetEvent _ReadThreadWait;
        internal IPEndPoint _RemoteIPEndPoint;

        public string BindAddress
		{
			get { return _BindAddress; }
		}

		public string ServerAddress
		{
			get { return _ServerAddress; } 
			set { _ServerAddress = value; } 
		}

        public int ServerPort
        {
            get { return _ServerPort; }
            set { _ServerPort = value; }
        }


        public SessionStatusEnums SessionStatus
		{
			get { return _SessionStatus; }
		}


        public TAUDPSession(string bindAddress, string serverAddress, int serverPort, int clientRecievebufferSize)
		{
            _SocketReaderThread = null;
            _BindAddress = bindAddress;
			_ServerAddress = serverAddress;
            _ServerPort = serverPort;
            // ReuseAddress is set before the socket is bound in ConnectToServer, so several
            // sessions on one host can bind the same group port.
            _Client = new UdpClient();

            _Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
            _Client.Client.ReceiveBufferSize = clientRecievebufferSize;
            _Client.DontFragment = true;


            _SessionStatus = SessionStatusEnums.DISCONNECTED;
            _ReadThreadWait = new AutoResetEvent(false);
		
		}

		public SessionStatusEnums ConnectToServer()
		{
		
			if (_SessionStatus != SessionStatusEnums.CONNECTING)
			{
                try
                {
                    _IpAddress = Dns.GetHostAddresses(ServerAddress);
                    // If resolution returns no addresses, nothing is bound or started and the
                    // current status is returned unchanged.
                    if (_IpAddress.Length >= 1)
                    {
                        // bind connection
                        IPEndPoint localEp = new IPEndPoint(Array.Find(Dns.GetHostAddresses(_BindAddress), a => a.AddressFamily == AddressFamily.InterNetwork), _ServerPort);
                        // The local endpoint uses the server port because multicast datagrams
                        // arrive on the group's port; if the bind host has no IPv4 address,
                        // Array.Find yields null, the IPEndPoint constructor throws, and the
                        // general catch below handles it.
                        _Client.Client.Bind(localEp);
                        IPEndPoint groupEP = new IPEndPoint(_IpAddress[0], _ServerPort);

                        // set connection options
                        _Client.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 12);
                        // Receive later overwrites this with the sender of each datagram, so after
                        // the first packet it no longer holds the group address.
                        _RemoteIPEndPoint = groupEP;
                        _Client.JoinMulticastGroup(_IpAddress[0]);

                        // set session status
                        _SessionStatus = SessionStatusEnums.CONNECTED;
                        // Raised on the caller's thread before the reader thread starts, so a
                        // handler runs before any packet event can fire.
                        if (OnSessionConnectedEventHandler != null)
                            OnSessionConnectedEventHandler(this);

                        // start listenner
                        _SocketReaderThread = new Thread(new ThreadStart(ReceiveDataThreadProc));
                        // The thread is not marked background, so a running read loop keeps the
                        // process alive until the session is closed.
                        _SocketReaderThread.Start();
                    }
                }
                catch (SocketException sockErr)
                {
                    if (_SessionStatus == SessionStatusEnums.CONNECTING)
                    {
                        DisconnectArgs discArgs = new DisconnectArgs(sockErr, "ConnectToServer SocketError(" + sockErr.ErrorCode.ToString() + ") " + sockErr.Message, TcpErrorCodes.ConnectError);
                        FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                    }
                }
                catch (Exception generalErr)
                {
                    if (_SessionStatus == SessionStatusEnums.CONNECTING)
                    {
                        DisconnectArgs discArgs = new DisconnectArgs(generalErr, "ConnectToServer GeneralError " + generalErr.Message, TcpErrorCodes.ConnectError);
                        FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                    } 
                }
			}
            return this.SessionStatus;
		}

		public void CloseConnectToServer()
		{
            InternalCloseConnectionToServer();
		}

		/// <summary>
		/// Can run more than once, from CloseConnectToServer, Dispose or FireDisconnectEvent; later
		/// calls only close the already closed socket again. Closing the socket also makes a
		/// blocked Receive on the reader thread throw, and that catch then raises the disconnect
		/// event from the reader thread.
		/// </summary>
		protected internal void InternalCloseConnectionToServer()
		{
			try
			{
                try
                {
                    // Throws if ConnectToServer never resolved an address; the empty catch
                    // swallows that and the finally still closes the socket and marks the
                    // session DISCONNECTED.
                    _Client.DropMulticastGroup(_IpAddress[0]);
                    // Skipped when FireDisconnectEvent has already set DISCONNECTED; Shutdown
                    // throws on an unconnected socket. The finally closes the socket either way.
                    if (_SessionStatus != SessionStatusEnums.DISCONNECTED)
                    {
                        _Client.Client.Shutdown(SocketShutdown.Both);
                        _Client.Client.Close();
                        _SessionStatus = SessionStatusEnums.DISCONNECTED;
                    }
                }
                catch
                {
                }
			}
			finally
			{
				// Runs whether or not the inner block succeeded, so the socket is always closed
				// and the status always ends as DISCONNECTED.
				_Client.Client.Close();
				_SessionStatus = SessionStatusEnums.DISCONNECTED;
			}
		}

		/// <summary>
		/// The order matters: setting the state first stops the read loop and makes the close skip
		/// Shutdown, and subscribers are notified only after the socket is closed, on whichever
		/// thread detected the error.
		/// </summary>
		protected internal void FireDisconnectEvent(SessionStatusEnums state, DisconnectArgs reason)
		{
		
			// before we announce anything this class has to be sure that he is in the correct 
			// state
			_SessionStatus = state;

			// disconnect the channel
			InternalCloseConnectionToServer();

			// announce the disconnecct
			if (OnSessionDisconnectEventHandler != null)
				OnSessionDisconnectEventHandler(this, reason);
		}

		/// <summary>
		/// Handler exceptions are swallowed here so a failing subscriber does not end the read loop
		/// or trigger a disconnect.
		/// </summary>
		internal void FireNewPacket(byte[] packet)
		{
			try
			{
				if (OnNewPacketEventHandler != null)
					OnNewPacketEventHandler(this, packet);
			}
			catch
			{
			}
		}


		public override string ToString()
		{
            if (_Client.Client.RemoteEndPoint != null)
            {
                // Combines the remote endpoint's address with the local endpoint's port; for an
                // unconnected UDP socket RemoteEndPoint is null and an empty string is returned.
                return "IPAddress(" + IPAddress.Parse(((IPEndPoint)_Client.Client.RemoteEndPoint).Address.ToString()) + ") Port(" + ((IPEndPoint)_Client.Client.LocalEndPoint).Port.ToString() + ")";
            }
            else
                return "";
		}


		protected internal void ResetCounters()
		{
		}

        /// <summary>
        /// Runs on the thread started by ConnectToServer. Each catch below calls
        /// FireDisconnectEvent, which sets DISCONNECTED, so any error ends the loop after that
        /// iteration.
        /// </summary>
        private void ReceiveDataThreadProc()
        {

            // temp buffer for data recv on sock
            byte[] recvBuffer = null;

            // keep on reading as long as the session is connected
            while (_SessionStatus == SessionStatusEnums.CONNECTED)
            {
                try
                {
                    recvBuffer = _Client.Receive(ref _RemoteIPEndPoint);
                    // Rechecked because the session may have been closed while Receive was
                    // blocked; a datagram returned in that window is dropped.
                    if (_SessionStatus == SessionStatusEnums.CONNECTED)
                    {
                        // call the delegate to process the packet
                        try
                        {
                            this.FireNewPacket(recvBuffer);
                        }
                        catch (ThreadAbortException taEx)
                        {
                            DisconnectArgs discArgs = new DisconnectArgs(taEx, "Read_Callback Error: " + taEx.Message, TcpErrorCodes.SocketReadException);
                            this.FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                        }
                        catch (Exception)
                        {
                        }

                    }
                }
                catch (ThreadAbortException taEx)
                {
                    DisconnectArgs discArgs = new DisconnectArgs(taEx, "Read_Callback Error: " + taEx.Message, TcpErrorCodes.SocketReadException);
                    this.FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                }
                catch (SocketException sEx)
                {
                    DisconnectArgs discArgs = new DisconnectArgs(sEx, "Read_Callback Error: " + sEx.Message, TcpErrorCodes.SocketReadException);
                    this.FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                }
                catch (ObjectDisposedException odEx)
                {
                    DisconnectArgs discArgs = new DisconnectArgs(odEx, "Read_Callback Error: " + odEx.Message, TcpErrorCodes.SocketReadException);
                    this.FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                }
                catch (Exception gEx)
                {
                    DisconnectArgs discArgs = new DisconnectArgs(gEx, "Read_Callback Error: " + gEx.Message, TcpErrorCodes.SocketReadException);
                    this.FireDisconnectEvent(SessionStatusEnums.DISCONNECTED, discArgs);
                }

            }

            // Signals waiters on _ReadThreadWait that the read loop has exited.
            _ReadThreadWait.Set();
        }

        /// <summary>
        /// Closes through the same path as CloseConnectToServer and does not wait for the reader
        /// thread to exit.
        /// </summary>
        public void Dispose()
        {
            InternalCloseConnectionToServer();
        }

    }
}
