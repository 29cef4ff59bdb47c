/*
 * Accepts TCP connections on a dedicated thread and turns each one into a TATcpSession.
 * StartServer resolves the address, starts the listener and then the thread. ListenerThreadProc
 * blocks on accept, gives each client a fresh random session ID, sends it as a reserved SessionID
 * packet and then raises the session and client events. StopServer clears the running flag and
 * stops the listener, which makes the blocked accept throw; the thread then signals an event
 * StopServer waits on. OnClientConnect does the same per-client steps for the asynchronous accept
 * pattern.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Transact.Utilities.Exceptions;
using Transact.Utilities.AtomicGenerators;

namespace Transact.Communications.TCP
{
    public class TATcpServer
    {
        #region Delegates

        #region Events

        public delegate void ServerSessionConnected(TATcpSession session);
        public event ServerSessionConnected OnServerSessionConnectedEventHandler;
        public delegate void ServerClientConnected(TcpClient client);
        public event ServerClientConnected OnServerClientConnectedEventHandler;


        #endregion

        #endregion


        #region Internal Members

        /// <summary>
        /// Source of the server's own ID and of every session ID sent to clients; the listener
        /// thread and OnClientConnect both draw from it.
        /// </summary>
        private AtomicRandNumGenerator _SessionIDGenerator;
        
        internal string _ServerAddress;
        internal int _ServerPort;
        internal int _ReceiveBufferSize;

        #endregion

        #region Public Members

        private string _LastExceptionMessage;
        public string LastExceptionMessage
        {
            get { return _LastExceptionMessage; }
            set { _LastExceptionMessage = value; }
        }

        #endregion

        #region Private Members

        private bool _ListnerStarted;
        /// <summary>
        /// Set by the listener thread as it exits, so StopServer can wait for it.
        /// </summary>
        private AutoResetEvent _ListnerThreadEvent;
        private int _ServerSessionID;
        private Thread _ListenerThread;

        #endregion

        #region Internal Members

        internal TcpListener _Listener;

        #endregion

        #region Properties

        public bool ListnerStarted { get { return (_ListnerStarted); } }
        public int ServerSessionID { get { return (_ServerSessionID); } }

        #endregion

        #region Constructor

        public TATcpServer(string serverAddress, int serverPort, int receiveBufferSize)
        {
            _ServerAddress = serverAddress;
            _ServerPort = serverPort;
            _ReceiveBufferSize = receiveBufferSize;
            _ListnerStarted = false;
            _ListnerThreadEvent = new AutoResetEvent(false);
            _SessionIDGenerator = new AtomicRandNumGenerator();
            _ServerSessionID = _SessionIDGenerator.GetRandomNumber;
        }

        #endregion

        #region Internal Methods

        private void ListenerThreadProc()
        {
            // Read again after each accept, so clearing it in StopServer ends the loop once the
            // blocked accept returns or throws.
            while (_ListnerStarted)
            {
                TcpClient client = null;
                try
                {
                    client = _Listener.AcceptTcpClient();
                    WireSessionID sessionInfo = new WireSessionID(_SessionIDGenerator.GetRandomNumber);
                    TATcpSession tcpSession = new TATcpSession(client, _ReceiveBufferSize, sessionInfo.SessionID);
                    // The SessionID packet is handed to the session before either event is raised,
                    // so no handler gets a session ahead of its ID packet.
                    tcpSession.SendBytes((short)ReservedPacketTypes.SessionID, sessionInfo.ToArray());
                    if (OnServerSessionConnectedEventHandler != null)
                        OnServerSessionConnectedEventHandler(tcpSession);
                    if(OnServerClientConnectedEventHandler != null)
                        OnServerClientConnectedEventHandler(client);
                }
                catch (Exception ex)
                {
                    _LastExceptionMessage = ex.Message;
                    // A client that fails, or a connect handler that throws, costs only that
                    // client; a failed accept ends the loop.
                    if (client == null)
                    {
                        // The listener is stopped here too, as StopServer skips a stopped loop.
                        _Listener.Stop();
                        _ListnerStarted = false;
                        _ListnerThreadEvent.Set();
                    }
                }
            }

            // Reached after StopServer clears the flag or after a failed accept; the event wakes a
            // StopServer that is waiting.
            _ListnerStarted = false;
            _ListnerThreadEvent.Set();
        }

        #endregion


        #region Public Methods

        public bool StartServer()
        {
            if (_ListnerStarted == false)
            {
                try
                {
                    IPAddress[] iaSocketAddress = Dns.GetHostAddresses(_ServerAddress);
                    // A name that resolves to no address starts nothing and false is returned;
                    // otherwise only the first address Dns lists is bound.
                    if (iaSocketAddress.Length >= 1)
                    {
                        IPEndPoint ep = new IPEndPoint(iaSocketAddress[0], _ServerPort);
                        _Listener = new TcpListener(ep);
                        // int.MaxValue asks for the largest pending-connection backlog, which the
                        // system caps at its own limit.
                        _Listener.Start(int.MaxValue);
                        //Start Thread to Accept Connections
                        _ListenerThread = new Thread(ListenerThreadProc);
                        // Set before the thread starts, since ListenerThreadProc exits at once if
                        // it reads false.
                        _ListnerStarted = true;
                        _ListenerThread.Start();
                    }
                }
                catch (Exception ex)
                {
                    // A resolve, bind or listen failure leaves the server stopped, with the
                    // message kept for the caller.
                    _LastExceptionMessage = ex.Message;
                    _ListnerStarted = false;
                }
            }
            return (_ListnerStarted);
        }

        public void StopServer()
        {
            if (_ListnerStarted)
            {
                // Cleared before stopping the listener so the loop, woken by the failing accept,
                // does not accept again.
                _ListnerStarted = false;
                _Listener.Stop();
                _Listener.Server.Close();
                // Waits at most 5 seconds; StopServer returns then even if the listener thread has
                // not signalled.
                _ListnerThreadEvent.WaitOne(5000);
            }
        }

        #endregion







        internal void OnClientConnect(IAsyncResult result)
        {
            try
            {
                TcpClient client = _Listener.EndAcceptTcpClient(result);
                WireSessionID sessionInfo = new WireSessionID(_SessionIDGenerator.GetRandomNumber);
                TATcpSession tcpSession = new TATcpSession(client, _ReceiveBufferSize, sessionInfo.SessionID);
                tcpSession.SendBytes((short)ReservedPacketTypes.SessionID, sessionInfo.ToArray());
                // Re-arms the next asynchronous accept before raising events, so a slow handler
                // does not hold up further connections; a failure anywhere here, a handler
                // included, is rethrown as TAException.
                _Listener.BeginAcceptTcpClient(new AsyncCallback(OnClientConnect), _Listener);
                if (OnServerSessionConnectedEventHandler != null)
                    OnServerSessionConnectedEventHandler(tcpSession);
                if (OnServerClientConnectedEventHandler != null)
                    OnServerClientConnectedEventHandler(client);
            }
            catch (Exception ex)
            {
                throw new TAException("OnClientConnect", ex);
            }
        }
    }
}
