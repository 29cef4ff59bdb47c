/*
 * Wraps one TCP connection that carries framed, typed packets, either as a client that dials
 * ServerAddress and ServerPort or as a server-side session built around an accepted TcpClient.
 * Outgoing packets go straight to the socket through PushPacket. With UseBufferedSends on, they
 * are instead appended to a memory stream that a background thread flushes in batches, and a
 * second optional thread sends keep-alive packets every 30 seconds. A reader thread per connection
 * rebuilds packets from the byte stream and raises them as events, handling session-ID and
 * keep-alive packets itself. Every send, read or connect failure ends in FireDisconnectEvent,
 * which closes the socket, swaps in a fresh TcpClient and either raises the disconnect event or,
 * with Reconnect set, starts a thread that retries ConnectToServer up to 15 times. _SessionStatus
 * is the state all these threads share, and it gates every send and read.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Net;
using System.Threading;


namespace Transact.Communications.TCP
{
  /// <summary>
  /// Dispose ends the session without reconnecting and closes the client.
  /// </summary>
  public class TATcpSession:IDisposable
	{
		#region Events

		public delegate void NewPacket (TATcpSession sender, TcpRawPacket packet);
		/// <summary>
		/// Raised on the reader thread for every packet except the reserved SessionID and KeepAlive
		/// types.
		/// </summary>
		public event NewPacket OnNewPacketEventHandler;

		public delegate void SessionConnected (TATcpSession sender);
		/// <summary>
		/// Raised from ConnectToServer on every successful connect, including each one made by the
		/// reconnect loop, which then also raises OnSessionReConnectedEventHandler.
		/// </summary>
		public event SessionConnected OnSessionConnectedEventHandler;

		public delegate void SessionReConnected(TATcpSession sender);
		public event SessionReConnected OnSessionReConnectedEventHandler;

		public delegate void ServerClientConnected(TcpClient sender);
		public event ServerClientConnected OnServerClientConnectedEventHandler;

		
		public delegate void SessionDisconnect(TATcpSession sender, DisconnectArgs reason);
		/// <summary>
		/// Raised by FireDisconnectEvent when Reconnect is off, or by the reconnect loop with the
		/// first failure's arguments after all 15 attempts fail.
		/// </summary>
		public event SessionDisconnect OnSessionDisconnectEventHandler;
		

		public delegate void NewPacketException(TATcpSession sender, Exception exception, TcpRawPacket packet);
		/// <summary>
		/// Raised when a NewPacket handler throws, so a fault in a handler does not end the
		/// session.
		/// </summary>
		public event NewPacketException OnNewPacketException;

		#endregion

		#region PrivateMembers

    /// <summary>
    /// Set only by the server-side constructor; client sessions leave it empty.
    /// </summary>
    private string _RemoteIP = "";
	  private TcpRawPacketWriter _packetWriter;

    /// <summary>
    /// Every close replaces this with a new TcpClient, so references held elsewhere go stale after
    /// a disconnect.
    /// </summary>
    internal  TcpClient    _Client = null;
	  internal  Thread       _SendKeepAliveThread;
	  internal  Thread       _BufferedSendsThread;
    internal  Thread       _SocketReaderThread;

    /// <summary>
    /// _SendLocker serializes socket writes between PushPacket and the batch flush, and it also
    /// guards UseBufferedSends; _SendBufferLocker guards _BufferedPackets between SendPacket and
    /// the flush thread.
    /// </summary>
    private   object       _SendLocker;
	  private   object       _SendBufferLocker;
	  internal  bool         _UseBufferedSends;
    /// <summary>
    /// Created when buffering starts and disposed by the flush thread when it exits, so it is null
    /// while buffering is off.
    /// </summary>
    private   MemoryStream _BufferedPackets = null;
    private   AutoResetEvent _BufferedThreadEvent = null;

	  private string _ServerAddress;
    private int _ServerPort;
    private int _ReceiveBufferSize;
    /// <summary>
    /// Assigned by the server-side constructor or by a SessionID packet from the peer.
    /// </summary>
    protected internal int _SessionID;
    private int _ReadTimeOut;
    private int _PacketsSent;
    private int _PacketsSentFailed;
    private int _PacketsReceived;
    private long _BytesSent;
    private long _BytesReceived;
    /// <summary>
    /// Read by every thread to gate sends, reads and reconnects, and written without a lock.
    /// </summary>
    private SessionStatusEnums _SessionStatus;
    /// <summary>
    /// Updated on each send and each delivered packet, but not on received keep-alives; the
    /// throughput properties measure up to this time.
    /// </summary>
    private DateTime _LastActivity;
    private SocketError _LastSocketErrorCode;
    private DateTime _ConnectionStarted;
    private DateTime _ConnectionStopped;
    private bool _SendKeepAlivePackets;
    private bool _Reconnect;
    /// <summary>
    /// Set for the whole reconnect loop so that FireDisconnectEvent does not start a second one.
    /// </summary>
    private bool _isReconnecting = false;
		#endregion


		#region Properties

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

		public int ReceiveBufferSize 
		{
			get
			{
				// A size of zero falls back to 2048 bytes, but only here; the socket buffers set
				// in InitGalmevikTCP use the raw field.
				return (_ReceiveBufferSize == 0 ? 2048 : _ReceiveBufferSize);
				}
			}

		
		public int SessionID
		{
			get { return _SessionID; }
		}
		

		public int ReadTimeOut 
		{
			get { return _ReadTimeOut; }
			set { _ReadTimeOut = value; }
		}
		

    /// <summary>
    /// Reflects the current TcpClient, which is replaced after any close, so it reads false once a
    /// session has dropped.
    /// </summary>
    public bool Connected
		{
      get
      {
        return _Client.Connected;
      }
		}


		public int PacketsSent 
		{ 
			get  { return _PacketsSent; } 
		}


		public int PacketsSentFailed 
		{
			get { return _PacketsSentFailed; } 
		}


		public int PacketsReceived 
		{
			get { return _PacketsReceived; } 
		}


		public long BytesSent 
		{
			get { return _BytesSent; } 
		}

		public IPEndPoint RemoteEndPoint
		{
			get { return (IPEndPoint)this._Client.Client.RemoteEndPoint; }
		}

		public long BytesReceived 
		{
			get { return _BytesReceived; } 
		}


		public SessionStatusEnums SessionStatus 
		{ 
			get { return _SessionStatus; } 
		}

		public DateTime LastActivity 
		{
			get { return _LastActivity; } 
		}


		public SocketError LastSocketErrorCode 
		{
			get { return _LastSocketErrorCode; } 
		}


		public DateTime ConnectionStarted
		{
			get { return _ConnectionStarted; } 
		}

		public DateTime ConnectionStopped 
		{
			get { return _ConnectionStopped; } 
		}


    /// <summary>
    /// Connection Started Value for ticks for Performance
    /// </summary>
    public long ConnectionStartedinTicks
    {
      get { return _ConnectionStarted.Ticks; }
    }
    

    /// <summary>
    /// Connection Stopped Value for ticks for Performance
    /// </summary>
    public long ConectionStoppedinTicks
    {
      get { return _ConnectionStopped.Ticks; }
    }
    

		public bool SendKeepAlivePackets 
		{
			get { return _SendKeepAlivePackets; } 
			set
			{
				if (_SendKeepAlivePackets != value)
				{
					SetKeepAlivePackets(value);
				}
			} 
		}
			

		public string RemoteIP 
		{
			get { return _RemoteIP; }
		}
	


		public bool Reconnect 
		{
			get { return _Reconnect;  }
			set { _Reconnect = value; }
		}
		

		/// <summary>
		/// Packets per second from ConnectionStarted to LastActivity; 300 packets sent over 60
		/// seconds gives 5.0.
		/// </summary>
		public double SendThroughPut 
		{
			get 
			{
      	TimeSpan ts = _LastActivity.Subtract(_ConnectionStarted);
        // With nothing sent the figure is 0, as for the receive figure.
        return (_PacketsSent > 0 ? _PacketsSent/ts.TotalSeconds : 0);
			} 
		}

    
    public double ReceiveThroughPut 
    {
      get 
      {
      	TimeSpan ts = _LastActivity.Subtract(_ConnectionStarted);
        return (_PacketsReceived > 0 ? _PacketsReceived/ts.TotalSeconds : 0);
      } 
    }



    /// <summary>
    /// Counts sent and received packets together; 100 sent and 200 received over 60 seconds gives
    /// 5.0.
    /// </summary>
    public double ThroughPut 
    {
      get 
      {
      	TimeSpan ts = _LastActivity.Subtract(_ConnectionStarted);
        return ((_PacketsReceived + _PacketsSent) > 0 ? (_PacketsReceived + _PacketsSent)/ts.TotalSeconds : 0);
      } 
    }




		public bool IsReconnecting 
		{
			get { return _isReconnecting; }
			set { _isReconnecting = value; }
		}


		#endregion


    /// <summary>
    /// Turns on socket-level TCP keep-alive and passes the timing to the KeepAliveValues control as
    /// three 4-byte integers: 1 for on, then interval, then duration, which the control reads as
    /// milliseconds. Turning it off only clears the KeepAlive option. This is separate from the
    /// packet-level keep-alives controlled by SendKeepAlivePackets.
    /// </summary>
    public void SetTCPKeepAlive(int interval, int duration, bool turnOn)
    {
      // Output buffer for the control call; its contents are not read.
      Byte[] opt = new Byte[10];

      if (!turnOn)
      {
        _Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 0);
        return;
      }
      _Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 1);
                
      var ms = new MemoryStream();
      var bw = new BinaryWriter(ms);

      bw.Write(1);
      bw.Write(interval);
      bw.Write(duration);

      byte[] inValue = ms.ToArray();
      bw.Close();

    _Client.Client.IOControl(IOControlCode.KeepAliveValues, inValue, opt);
    }





		/// <summary>
		/// Client-side session; nothing connects until ConnectToServer is called.
		/// </summary>
		public  TATcpSession(string serverAddress, int serverPort, int receiveBufferSize)
		{
			_ServerAddress        = serverAddress;	
			_ServerPort           = serverPort;	
			_ReceiveBufferSize    = receiveBufferSize;
			_SessionStatus        = SessionStatusEnums.DISCONNECTED;
			_Client               = new TcpClient();
			InitGalmevikTCP();
		}


		/// <summary>
		/// Client-side session without a target; ServerAddress and ServerPort must be set before
		/// ConnectToServer.
		/// </summary>
		public TATcpSession(int receiveBufferSize)
		{
			_ReceiveBufferSize = receiveBufferSize;
			_Client = new TcpClient();
			_SessionStatus = SessionStatusEnums.DISCONNECTED;
			InitGalmevikTCP();
		}


		/// <summary>
		/// Server-side session around a TcpClient a listener has already accepted, so it starts
		/// CONNECTED, with its reader running and its start time set to now.
		/// </summary>
		protected internal TATcpSession(TcpClient client, int receiveBufferSize, int sessionID)
		{
			_ReceiveBufferSize      = receiveBufferSize;
			_SessionID              = sessionID;

			_Client                 = client;
			_RemoteIP = ((IPEndPoint)this._Client.Client.RemoteEndPoint).Address.ToString();
      _ConnectionStarted      = DateTime.Now;
      _SessionStatus          = SessionStatusEnums.CONNECTED;
			InitGalmevikTCP();

			_SocketReaderThread     = new Thread(new ThreadStart(SocketReaderThreadProc));
			_SocketReaderThread.Interrupt();
			_SocketReaderThread.Start();

			try
			{
				// An exception from the handler closes this new session as a connect error.
				if (OnServerClientConnectedEventHandler != null) OnServerClientConnectedEventHandler(client);
			}
			catch (Exception generalException)
			{
				DisconnectArgs da = new DisconnectArgs(generalException, generalException.Message, TcpErrorCodes.ConnectError);
				FireDisconnectEvent(da);
			}
		}


		/// <summary>
		/// Shared setup for all constructors. It sizes both socket buffers from the raw receive
		/// size and creates the keep-alive and batch threads unstarted, to be started later by
		/// SendKeepAlivePackets and UseBufferedSends. The locks are made here so they exist before
		/// any send.
		/// </summary>
		void InitGalmevikTCP()
		{
    		_Client.ReceiveBufferSize = _ReceiveBufferSize;
		  	_Client.SendBufferSize = _ReceiveBufferSize;

      	_SendKeepAliveThread = new Thread(new ThreadStart (SendKeepAliveThreadProc));
    		_BufferedSendsThread = new Thread(new ThreadStart (BufferedSendsThreadProc));
  	  	_SendLocker = new object();
			_SendBufferLocker = new object();

				_packetWriter = new TcpRawPacketWriter();
		}

		#region Threading
		/// <summary>
		/// Turning buffering off signals the flush thread, which ends after its current pass and
		/// frees the stream. Turning it on creates a fresh event and stream, and starts the thread
		/// only when it is not already running.
		/// </summary>
		public bool UseBufferedSends 
		{
			get { return _UseBufferedSends; }
			set
			{
				lock (_SendLocker)
				{
				    if(value == false)
                    {
                        //If the thread is running, nudge it out of the event
                        if (_BufferedThreadEvent != null)
                        {
                            _BufferedThreadEvent.Set();
                        }

                        _UseBufferedSends = value;
				  }
				  else
				  {
					  _UseBufferedSends = value;
					  // A Thread can only be started once, so a batching loop that has exited is
					  // replaced by a new thread.
					  if (_BufferedSendsThread.ThreadState == ThreadState.Stopped)
						  _BufferedSendsThread = new Thread(new ThreadStart (BufferedSendsThreadProc));
					  if (_BufferedSendsThread.ThreadState == ThreadState.Unstarted)
					  {
						  _BufferedThreadEvent = new AutoResetEvent(false);
						  _BufferedPackets = new MemoryStream();
						  _BufferedSendsThread.Start();
					  }
				  }
				}
			}
		}



		/// <summary>
		/// Join runs only when the thread's state is exactly Running; a loop asleep in its
		/// 30-second wait reports WaitSleepJoin, and the call then returns without waiting. Turning
		/// the flag on starts a thread only on a change from off. If the previous loop is still
		/// asleep at that point, no new thread starts and that loop simply keeps running.
		/// </summary>
		internal void SetKeepAlivePackets(bool value)
		{
			bool old = _SendKeepAlivePackets;
			_SendKeepAlivePackets = value;

      if (!SendKeepAlivePackets)
      {
        if (old && (_SendKeepAliveThread.ThreadState == ThreadState.Running))
        {
          _SendKeepAliveThread.Join();
        }
      }
      else
      {
        // A keep-alive loop that has exited is replaced, as a Thread can only be started once.
        if (!old && (_SendKeepAliveThread.ThreadState == ThreadState.Stopped))
          _SendKeepAliveThread = new Thread(new ThreadStart (SendKeepAliveThreadProc));
        if (!old && (_SendKeepAliveThread.ThreadState == ThreadState.Unstarted))
        {
          _SendKeepAliveThread.Start();
        }
      }
		}

		#endregion

		/// <summary>
		/// Writes one packet straight to the socket under _SendLocker, so it never interleaves with
		/// a batch flush. The packet counts as sent even when the send reports an error. A
		/// SocketError other than the three accepted codes ends the session, and a thrown exception
		/// counts as a failed send and ends it too. Returns the byte count the socket reported, or
		/// 0 after an exception.
		/// </summary>
		int PushPacket(TcpRawPacket packet)
		{
			SocketError se;
			int bytesSent = 0;
			int totalBytes;
			
			try
			{
				// Only header plus payload goes to the socket: for a 10-byte payload that is
				// HeaderSize + 10 bytes, whatever the length of the packet buffer.
				totalBytes = packet.PacketSize + TcpRawPacketReader.HeaderSize;
				byte[] byteRawPacket = packet.GetPacketBuffer();
				
				lock (_SendLocker)
				{
					bytesSent = _Client.Client.Send(byteRawPacket, 0, totalBytes, SocketFlags.None, out se);
					_PacketsSent++;
					_BytesSent += bytesSent;
					_LastActivity = DateTime.Now;
				}
				switch (se)
				{
					case SocketError.IsConnected:
					case SocketError.IOPending:
					case SocketError.Success:
						break;
					default:
						{
							// Push Error for Connection Error!
							DisconnectArgs da = new DisconnectArgs("Socket Send Error: " + se.ToString(), TcpErrorCodes.SocketSendException);
							FireDisconnectEvent(da);
						}
						break;
				}
			}
			catch (Exception generalException)
			{
				_PacketsSentFailed++;
				DisconnectArgs da = new DisconnectArgs(generalException, "General Exepction Caught", TcpErrorCodes.SocketSendException);
				FireDisconnectEvent(da);
			}

			return bytesSent;
		}




		/// <summary>
		/// Polls once per millisecond until the event is set. Each pass takes whatever SendPacket
		/// has appended and empties the stream under _SendBufferLocker, so appends can continue
		/// during the send. The batch is then written as one Send under _SendLocker.
		/// </summary>
		internal void BufferedSendsThreadProc()
		{
    	while (!_BufferedThreadEvent.WaitOne(1))
			{
				byte[] byteBuffer;
				lock (_SendBufferLocker)
				{
					if (_BufferedPackets.Length > 0)
					{
						byteBuffer = _BufferedPackets.ToArray();
						_BufferedPackets.SetLength(0);
					}
					else continue;
				}
				// Bytes are counted here at flush time, while the packets themselves were counted
				// when queued.
				if (_SessionStatus == SessionStatusEnums.CONNECTED)
				{
					try
					{
				  	lock (_SendLocker)
						{
							_Client.Client.Send(byteBuffer, 0, byteBuffer.Length, SocketFlags.None);
							_BytesSent += byteBuffer.Length;
							_LastActivity = DateTime.Now;
						}
					}
					catch (Exception generalException)
					{
						// A failed flush loses the batch, so it counts as failed and ends the
						// session as a failed direct send does.
						_PacketsSentFailed++;
						DisconnectArgs da = new DisconnectArgs(generalException, "General Exepction Caught", TcpErrorCodes.SocketSendException);
						FireDisconnectEvent(da);
					}
				}
		      else
		      {
		      	//Drops Packets if Trying to buffer while not connected..
						_BufferedPackets.SetLength(0);
		      }
			}

		    // Freeing the stream and event here lets UseBufferedSends create new ones on the next
		    // enable.
		    if (_BufferedPackets != null)
		    {
		        _BufferedPackets.Dispose();
		        _BufferedPackets = null;
		    }

		    _BufferedThreadEvent = null;
		}

		/// <summary>
		/// Builds one keep-alive packet and resends it every 30 seconds while the flag stays on. It
		/// goes through SendPacket, so with buffering on it joins the batch. The flag is checked
		/// only after each sleep, so the loop can outlive a switch-off by up to 30 seconds.
		/// </summary>
		internal void SendKeepAliveThreadProc() 
		{
			TcpRawPacketWriter trpw = new TcpRawPacketWriter();
			byte[] byteBuffer = new byte[0];

			// A KeepAlive packet has an empty payload; the receiving side drops it without raising a
			// packet event.
			TcpRawPacket trp = trpw.CreatePacketFromBytes((int)ReservedPacketTypes.KeepAlive, byteBuffer);

			while (_SendKeepAlivePackets)
			{
				if (_SessionStatus == SessionStatusEnums.CONNECTED)
				{
                    SendPacket(trp);
				}
				Thread.Sleep(30*1000);
			}
		}

		/// <summary>
		/// Every failure path ends here. The status check makes it act once per connection: the
		/// first call closes the socket and sets DISCONNECTED, and later calls from other threads
		/// for the same loss do nothing. With Reconnect off it raises the disconnect event. With
		/// Reconnect on it hands the reason to a new reconnect thread, unless one is already
		/// running; in that case a failed attempt inside that loop just closes the socket and
		/// returns.
		/// </summary>
		protected internal void FireDisconnectEvent(DisconnectArgs reason)
		{
			if (_SessionStatus != SessionStatusEnums.DISCONNECTED)
			{
        InternalCloseConnectionToServer(reason);
				
				if (!_Reconnect)
				{
					if (OnSessionDisconnectEventHandler != null) OnSessionDisconnectEventHandler(this, reason);
				}

				//Threaded Off Reconnect!
				else if (_SessionStatus != SessionStatusEnums.RECONNECTING &&
					!_isReconnecting)
				{
					Thread reconnectThread = new Thread(new ParameterizedThreadStart(ReconnectThreadProc));
          reconnectThread.Start(reason);
				}
			}
		}

		#region Connection-Methods

		/// <summary>
		/// Sets Session Status To Disconnected,
		/// shuts down the Client Socket and prepares a new Client
		/// </summary>
		protected internal void InternalCloseConnectionToServer(DisconnectArgs args)
		{
      try
      {
        try
        {
          // Status goes to DISCONNECTED first so the reader loop and the send paths stop treating
          // the socket as live. Shutdown throws on a socket that is not connected, and the empty
          // catch swallows that.
          _SessionStatus = SessionStatusEnums.DISCONNECTED;
          _ConnectionStopped = DateTime.Now;

          if (this._Client != null)
          {
            _Client.Client.Shutdown(SocketShutdown.Both);
            _Client.Client.Close();
          }

        }
        catch (Exception)
        { }
      }
		  finally
		  {
				// Always leaves a fresh client, because a closed TcpClient cannot connect again;
				// the old one is closed even when Shutdown threw.
				_Client.Close();
				_Client = new TcpClient();
				_Client.ReceiveBufferSize = _ReceiveBufferSize;
				_Client.SendBufferSize = _ReceiveBufferSize;
		  }
		}
		

		/// <summary>
		/// Retries ConnectToServer up to 15 times, 2 seconds apart, so it gives up after roughly 30
		/// seconds plus connect time. On success it raises the reconnected event. If every attempt
		/// fails, it raises the disconnect event with the reason that started the loop.
		/// </summary>
		internal void ReconnectThreadProc(object obj)
		{
      DisconnectArgs disConnectArgs = obj as DisconnectArgs;

                IsReconnecting = true;

                //Looping 15 Times to try reconnect!
                for (int i = 0; i < 15; i++)
                {
                    // RECONNECTING before each try makes ConnectToServer keep the counters and the
                    // original start time.
                    _SessionStatus = SessionStatusEnums.RECONNECTING;

                    if (ConnectToServer() == SessionStatusEnums.CONNECTED)
                    {
                        IsReconnecting = false;
                        if (OnSessionReConnectedEventHandler != null) OnSessionReConnectedEventHandler(this);
                        return;
                    }

                    //ConnectToServer should Already doa Close on Failed Connect!
                    //However, added additional protection!
                    InternalCloseConnectionToServer(new DisconnectArgs("Reconnecting", TcpErrorCodes.SocketClosed));
                    Thread.Sleep(2 * 1000);
                }

                // if Connection could not be re-Established..
                IsReconnecting = false;

                if (OnSessionDisconnectEventHandler != null) OnSessionDisconnectEventHandler(this, disConnectArgs);
		}
		#endregion Connection-Methods

		/// <summary>
		/// Runs on the reader thread. Catching here keeps a handler exception from reaching the
		/// reader's catch, which would close the session as an invalid packet.
		/// </summary>
		internal void FireNewPacket(TcpRawPacket packet)
		{
			_LastActivity = DateTime.Now;

            try
            {
                if (OnNewPacketEventHandler != null) OnNewPacketEventHandler(this, packet);
            }
            catch (Exception generalException)
            {
                if (OnNewPacketException != null) OnNewPacketException(this, generalException, packet);
            }
		}		
		

		/// <summary>
		/// Takes the first four payload bytes as a little-endian Int32. A payload shorter than four
		/// bytes throws EndOfStreamException, which the reader turns into an InvalidPacket
		/// disconnect.
		/// </summary>
		internal void SetSessionID(TcpRawPacket rawPacket)
		{
			MemoryStream ms        = new MemoryStream(rawPacket.PacketData);
			BinaryReader br        = new BinaryReader(ms);

			_SessionID = br.ReadInt32();
			br.Close(); 
		}

		/// <summary>
		/// Routes one completed packet: the SessionID type sets _SessionID, KeepAlive is dropped,
		/// and every other type value goes to FireNewPacket.
		/// </summary>
		internal void InternalCreateRawPacket(TcpRawPacketReader packet)
		{
			TcpRawPacket rawPacket = new TcpRawPacket(packet.PacketType, packet.PacketSize, packet._PacketBuffer);
			switch ((ReservedPacketTypes)rawPacket.PacketType)
			{
				case ReservedPacketTypes.SessionID:
					SetSessionID(rawPacket);
					break;
				case ReservedPacketTypes.KeepAlive:
					break;
				default:
					FireNewPacket(rawPacket);
					break;
			}
			rawPacket = null;
		}


		/// <summary>
		/// Blocks in Receive, feeds each chunk to a TcpRawPacketReader and dispatches every packet
		/// the reader completes.
		/// </summary>
		internal void SocketReaderThreadProc()
		{
			int reads;
			TcpRawPacketReader reader = new TcpRawPacketReader(ReceiveBufferSize);
			// A close replaces the client, and a reconnect starts a reader of its own, so this
			// reader ends with the client it started on.
			TcpClient client = _Client;

			// Each failure below calls FireDisconnectEvent, whose close sets DISCONNECTED and
			// replaces the client, so the loop exits on its next check.
			while (_SessionStatus != SessionStatusEnums.DISCONNECTED && client == _Client)
			{
				try
				{
					reads = client.Client.Receive(reader.ReceiveBuffer, ReceiveBufferSize, SocketFlags.None);
					// A read of 0 bytes means the peer closed. Data that arrives while the status
					// is anything but CONNECTED is also treated as a closed connection.
					if (reads > 0 && _SessionStatus == SessionStatusEnums.CONNECTED)
					{
							try
							{
								_BytesReceived += reads;

								//When a packet is complete, make a new ReciveBuffer! (Clears ArrayStreams)
								if (reader.PacketComplete) reader = new TcpRawPacketReader(ReceiveBufferSize);
								// Append returns any bytes past the end of the current packet. For
								// a read holding two whole packets and half of a third: the first
								// reader completes and leaves the rest as overflow, and a second
								// reader seeded with that overflow completes and leaves the half
								// packet. A third reader holding that half is incomplete, so the
								// loop exits and the next Receive appends to it.
								byte[] overflow = reader.Append(reads);
							
								while (reader.PacketComplete)
								{
									InternalCreateRawPacket(reader);
									// Counts every packet, keep-alives and session-ID packets
									// included.
									_PacketsReceived++;

									//Publish the Next Reader
									if (overflow.Length > 0)
                                    {
                                        reader = new TcpRawPacketReader(overflow, overflow.Length, ReceiveBufferSize);
                                        overflow = reader.Append(overflow.Length);
                                    }
									else reader = new TcpRawPacketReader(ReceiveBufferSize);
								}
							}
							catch (Exception generalException)
							{
								DisconnectArgs drm = new DisconnectArgs(generalException, "SocketReaderThreadProc Error Invalid Packet." + Environment.NewLine + reader.ToString(), TcpErrorCodes.InvalidPacket);
								FireDisconnectEvent(drm);
							}
					}
					else
					{
						DisconnectArgs da = new DisconnectArgs("SocketReaderThreadProc Connection Was Closed.", TcpErrorCodes.SocketClosed);
						FireDisconnectEvent(da);
					}

				}


				catch (ObjectDisposedException oe)
				{
					DisconnectArgs da = new DisconnectArgs(oe, "SocketReaderThreadProc Error", TcpErrorCodes.SocketReadException);
					FireDisconnectEvent(da);
				}
				
				catch (ArgumentException ae)
				{
					DisconnectArgs da = new DisconnectArgs(ae, "SocketReaderThreadProc Error", TcpErrorCodes.SocketReadException);
					FireDisconnectEvent(da);
				}
				
				catch (Exception generalException)
				{
					DisconnectArgs da = new DisconnectArgs(generalException, "SocketReaderThreadProc Error", TcpErrorCodes.SocketReadException);
					FireDisconnectEvent(da);
				}
			}
		}


		/// <summary>
		/// Resets all activity Counters..
		/// </summary>

		protected internal void ResetCounters()
		{
			_BytesReceived = 0;     
			_BytesSent = 0;   
			_LastSocketErrorCode = SocketError.Success;
			_PacketsReceived = 0;
			_PacketsSent = 0;
			_PacketsSentFailed = 0;
      // The session ID is cleared too, so it reads 0 until the peer sends a new SessionID packet.
      _SessionID = 0;
		}


    /// <summary>
    /// Blocking connect. It returns the current status without acting when the client is already
    /// connected or a connect is in progress. A first connect resets the counters and start time; a
    /// reconnect keeps them. Failures are reported only while the status is still CONNECTING, so a
    /// disconnect already fired mid-connect is not reported twice.
    /// </summary>
    public SessionStatusEnums ConnectToServer()
		{
			if ((!_Client.Connected)&&(_SessionStatus != SessionStatusEnums.CONNECTING))
			{
				if (_SessionStatus != SessionStatusEnums.RECONNECTING)
				{
					ResetCounters();
					_ConnectionStarted = DateTime.Now;
				}

				_SessionStatus = SessionStatusEnums.CONNECTING;
				try
				{
					// Only the first resolved IPv4 address is tried, as the client is IPv4.
					IPAddress[] addresses = Dns.GetHostAddresses(ServerAddress);
					if (addresses.Length >= 1)
					{
						// If no IPv4 address is found, Array.Find yields null, the IPEndPoint
						// constructor throws ArgumentNullException, and the general handler
						// reports a connect error.
						IPEndPoint ep = new IPEndPoint(Array.Find(addresses, a => a.AddressFamily == AddressFamily.InterNetwork), ServerPort);

						//Use Blocking sockets to connect..
						_Client.Connect(ep);
	    				
		  				// NoDelay turns off Nagle's algorithm so small packets go out without
		  				// waiting to be combined.
		  				_Client.NoDelay = true;
						
						//Avoid Query if Disconnect Event Fired in the Middle of Connect!
						if (_SessionStatus == SessionStatusEnums.CONNECTING)
						{
							_SessionStatus = SessionStatusEnums.CONNECTED;
							if (OnSessionConnectedEventHandler != null) OnSessionConnectedEventHandler(this);
						}

						// The reader starts once the session is CONNECTED, or it would take the
						// first packet for a closed connection.
						_SocketReaderThread = new Thread( new ThreadStart(SocketReaderThreadProc));
						_SocketReaderThread.Start();
	    				
					}
				}

				catch (SocketException se)
				{
					if (_SessionStatus == SessionStatusEnums.CONNECTING)
					{
						DisconnectArgs da = new DisconnectArgs(se, "ConnectToServer SocketError(" + se.ErrorCode.ToString() + ") " + se.Message, TcpErrorCodes.ConnectError);
						FireDisconnectEvent(da);
					}
				}
				catch (Exception generalException)
				{
					if (_SessionStatus == SessionStatusEnums.CONNECTING)
					{
						DisconnectArgs da = new DisconnectArgs(generalException, "ConnectToServer GeneralError " + generalException.Message, TcpErrorCodes.ConnectError);
						FireDisconnectEvent(da);
					}
				}
			}
			return SessionStatus;
		}


		/// <summary>
		/// Stops the keep-alive and batch threads, then closes through FireDisconnectEvent with
		/// Reconnect held off for that one call. Reconnect is restored afterwards, so a later
		/// ConnectToServer still reconnects automatically. If the session is already DISCONNECTED,
		/// no event is raised.
		/// </summary>
		public void CloseConnectToServer()
		{
			SetKeepAlivePackets(false);
			UseBufferedSends = false;

			if (_SessionStatus != SessionStatusEnums.DISCONNECTED)
			{
				DisconnectArgs da = new DisconnectArgs("Connection Closed", TcpErrorCodes.SocketClosed);
				// A session closed on purpose does not reconnect.
				bool reconnect = _Reconnect;
				_Reconnect = false;
				FireDisconnectEvent(da);
				_Reconnect = reconnect;
			}
		}


		/// <summary>
		/// Clears Reconnect for good, so the disconnect event fires once and no reconnect thread
		/// starts. The later CloseConnectToServer finds the session DISCONNECTED and raises nothing
		/// more. The final Close releases the fresh client that the close left behind.
		/// </summary>
		public void Dispose()
		{
			_Reconnect = false;
			DisconnectArgs da = new DisconnectArgs("Connection Closed", TcpErrorCodes.SocketClosed);
			FireDisconnectEvent(da);
			SetKeepAlivePackets(false);
			UseBufferedSends = false;
			CloseConnectToServer();
			_Client.Close();
		}


		/// <summary>
		/// This Method bypasses its buffered Thread & Connection State
		/// it used for Socket in progress sending on other Thread Issues ..
		/// </summary>
		/// <param name="packet"></param>
		/// <returns></returns>
		public int SendImmediatePacket(TcpRawPacket packet)
		{
			int bytesSent = 0;
			// Only a CONNECTED session sends; otherwise 0 is returned and nothing is counted. The
			// write still takes _SendLocker, so it cannot interleave with a batch flush.
			if (_SessionStatus  == SessionStatusEnums.CONNECTED) 
			{
				bytesSent = PushPacket(packet);
			}
			return bytesSent;
		}

		/// <summary>
		/// Sends directly when buffering is off and returns the bytes sent. With buffering on, it
		/// appends SendBufferSize bytes of the packet buffer to the batch, counts the packet as
		/// sent and returns 0; its bytes are counted when the batch is flushed. Nothing is queued
		/// or counted unless the session is CONNECTED.
		/// </summary>
		public int SendPacket(TcpRawPacket packet)
		{
			int bytesSent = 0;
			try
			{
				if (_SessionStatus == SessionStatusEnums.CONNECTED)
				{
					if (!_UseBufferedSends)
					{
						bytesSent = PushPacket(packet);
						return bytesSent;
					}

					lock (_SendBufferLocker)
					{
						_BufferedPackets.Write(packet.GetPacketBuffer(), 0, packet.SendBufferSize);
						_PacketsSent++;
					}
				}
			}
			catch (Exception generalException)
			{
				_PacketsSentFailed++;
				DisconnectArgs da = new DisconnectArgs(generalException, "General Exepction Caught", TcpErrorCodes.SocketSendException);
				FireDisconnectEvent(da);
			}
			return bytesSent;
		}


		/// <summary>
		/// For offset 4 and length 6, the packet carries bytes 4 to 9 of the buffer. The copy runs
		/// before SendPacket's try block, so an out-of-range slice throws ArgumentException to the
		/// caller instead of ending the session.
		/// </summary>
		public int SendBytes(short packetType, byte[] buffer, int offset, int length)
		{
			// Only the bytes from offset up to offset + length are sent.
			byte[] part = new byte[length];
			Buffer.BlockCopy(buffer, offset, part, 0, length);
			return SendPacket(_packetWriter.CreatePacketFromBytes(packetType, part));
		}


		/// <summary>
		/// Like SendImmediatePacket, this skips the batch even when buffering is on.
		/// </summary>
		public int SendImmediateBytes(short packetType, byte[] buffer)
		{
			int bytesSent = 0;
			if (_SessionStatus == SessionStatusEnums.CONNECTED)
			{
				bytesSent = PushPacket(_packetWriter.CreatePacketFromBytes(packetType, buffer));
			}
			return bytesSent;
		}


		public int SendBytes(short packetType, byte[] buffer)
		{
			return SendBytes(packetType, buffer, 0, buffer.Length);
		}


		/// <summary>
		/// The first form is used once the socket has a remote end point; its Port is the local
		/// port, not the remote one.
		/// </summary>
		public override string ToString()
		{
			if (this._Client.Client.RemoteEndPoint != null)
				return ("IPAddress(" + 
					IPAddress.Parse(((IPEndPoint)this._Client.Client.RemoteEndPoint).Address.ToString()) + ") Port(" + 
          ((IPEndPoint)this._Client.Client.LocalEndPoint).Port.ToString() + ") BytesCompSent(" + 
					_BytesSent.ToString("N0") + ") BytesReceived(" + 
					_BytesReceived.ToString("N0") + ") PacketSent(" + 
					_PacketsSent.ToString("N0") + ") PacketsReceived(" + 
					_PacketsReceived.ToString("N0") + ")) SessionID(" +
					_SessionID + ")");

			else
				return ("SessionID(" +
					_SessionID + ") BytesCompSent(" +
					_BytesSent.ToString("N0") + ") BytesReceived(" +
					_BytesReceived.ToString("N0") + ") PacketSent(" +
					_PacketsSent.ToString("N0") + ") PacketsReceived(" +
					_PacketsReceived.ToString("N0") + ")");
		}
	}
}
