namespace Transact.Communications.UDP
{	
	using System;
	using System.Net;
	using System.Net.Sockets;
	
	public class TAUDPDirectServer : IDisposable
	{			
		public event OnUDPServerErrorHand OnUDPDerserError;				
		public event OnUDPPacketRecievedHand OnUDPPacketReceived;				
		
		private void OnOnUDPServerError( string ErrorMsg )
		{
			if ( null != OnUDPDerserError )
				OnUDPDerserError ( this, ErrorMsg );
		}

		private void OnOnUDPPacketReceived ( byte[] data )
		{
			if ( null != OnUDPPacketReceived )
				OnUDPPacketReceived ( this, data );					
		}		
		
		private bool _disposed = false;
		private Socket _serverSocket = null;
		private string _remoteAddress;
		private int _connectionPort;
		private EndPoint _remoteEndpoint;
		private int _packetsSent;
		private long _bytesSent;
		private int _sendBuffer;
		private int _ttl;
		private DateTime _sessionStarted;
		private DateTime _lastActivity;
		private byte[] _inboundUDP;

		public TAUDPDirectServer(string remoteAddress, string localBindAddress, int connectionPort, int initialSendBuffer, int TTL)
		{		
			_remoteAddress = remoteAddress;
			_connectionPort = connectionPort;

			try
			{				
				_inboundUDP = new byte[1024];

				IPHostEntry localhost = Dns.GetHostEntry(localBindAddress);
				IPEndPoint localEndpoint = new IPEndPoint(Array.Find(localhost.AddressList, a => a.AddressFamily == AddressFamily.InterNetwork),connectionPort);
								
				_serverSocket = new Socket (AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp); 

				_serverSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
				
				_serverSocket.Bind(localEndpoint);
	
				_remoteEndpoint = new IPEndPoint(IPAddress.Any, 0);

				_serverSocket.BeginReceiveFrom(_inboundUDP, 0, _inboundUDP.Length, System.Net.Sockets.SocketFlags.None, ref _remoteEndpoint, new AsyncCallback(OnUPDReceive), _remoteEndpoint );
														
				_sessionStarted = System.DateTime.Now;				
			}
			catch ( Exception ex )
			{
				OnOnUDPServerError( ex.Message );
				// No handler can be subscribed yet, so the caller gets the failure.
				throw;
			}			
			
		}

		public void OnUPDReceive(IAsyncResult ar)
		{
			try
			{
				EndPoint tempRemote = new IPEndPoint(IPAddress.Any, 0);

				int received = _serverSocket.EndReceiveFrom(ar, ref tempRemote);

				_remoteEndpoint = tempRemote;

				byte[] data = new byte[received];
				Buffer.BlockCopy(_inboundUDP, 0, data, 0, received);
				OnOnUDPPacketReceived ( data ); 

				_serverSocket.BeginReceiveFrom(_inboundUDP, 0, _inboundUDP.Length, System.Net.Sockets.SocketFlags.None, ref _remoteEndpoint, new AsyncCallback(OnUPDReceive), _remoteEndpoint );
			}
			catch ( Exception ex )
			{
				OnOnUDPServerError( ex.Message );
			}
		}
		
		public TAUDPDirectServer(IPEndPoint sourceEndPoint, int initialSendBuffer, int TTL)
		{			
		}
			
		/// <summary>
		/// Remote UDP address; if needed; it can be re-assigned
		/// </summary>
		public string RemoteAddress
		{
			get
			{
				return _remoteAddress;				
			}
			set
			{
				_remoteAddress = value;
			}
		}

		/// <summary>
		/// Remote port; if needed; it can be re-assigned
		/// </summary>
		public int ConnectionPort
		{
			get 
			{
				return _connectionPort;
			}
			set
			{
				_connectionPort = value;
			}
		}
	
		
		/// <summary>
		/// Time the session was started.
		/// </summary>
		public DateTime SessionStarted
		{
			get 
			{
				return _sessionStarted;
			}
		}

		/// <summary>
		/// Time of the last successful send.
		/// </summary>
		public DateTime LastActivity
		{
			get 
			{
				return _lastActivity;
			}
		}

		/// <summary>
		/// Total number of packets sent
		/// </summary>
		public int PacketsSent
		{
			get 
			{
				return _packetsSent;
			}
			set
			{
				_packetsSent = value;
			}
		}

		/// <summary>
		/// Total number of bytes sent.
		/// </summary>
		public long BytesSent
		{
			get 
			{
				return _bytesSent;
			}
			set
			{
				_bytesSent = value;
			}
		}
		
		/// <summary>
		/// Sends a UDP packet.
		/// </summary>
		/// <param name="data">Data to send.</param>
		/// <returns>The number of bytes sent.</returns>
		public int Send(byte[] data)
		{				
			int num = 0;

			try
			{				
				// Until a datagram arrives, sends go to RemoteAddress and ConnectionPort.
				EndPoint target = ((IPEndPoint)_remoteEndpoint).Port != 0 ? _remoteEndpoint : new IPEndPoint(Array.Find(Dns.GetHostAddresses(_remoteAddress), a => a.AddressFamily == AddressFamily.InterNetwork), _connectionPort);
				num = _serverSocket.SendTo( data, target );

				if ( num > 0 )
				{						
					_bytesSent = _bytesSent + data.Length;					
					_packetsSent++;					
					_lastActivity = System.DateTime.Now;
				}
			}
			catch ( Exception ex )
			{
				OnOnUDPServerError( ex.Message );
			}

			return num;
		}
				
		/// <summary>
		/// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
		/// </summary>
		public void Dispose()
		{			
			Dispose(true);
			GC.SuppressFinalize(this);			
		}

		/// <summary>
		/// Dispose(bool disposing) executes in two distinct scenarios. If disposing equals true, the method has been called directly or indirectly by a user's code. Managed and unmanaged resources can be disposed. If disposing equals false, the method has been called by the runtime from inside the finalizer and you should not reference other objects. Only unmanaged resources can be disposed.
		/// </summary>
		/// <param name="disposing"></param>
		private void Dispose(bool disposing)
		{
			// Check to see if Dispose has already been called.			
			if(!_disposed)
			{
				try
				{
					_serverSocket.Close();	
				}
				catch
				{					
				}
			}
		}

		/// <summary>
		/// The destructor will run only if the user forgets to call Dispose().
		/// </summary>
		~TAUDPDirectServer()      
		{		
			Dispose(false);			
		}
	}
}
