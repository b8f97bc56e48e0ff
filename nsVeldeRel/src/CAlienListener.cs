using System;
using System.Collections.Generic;
using System.Text;

using System.Collections;
using System.Net.Sockets;
using System.Net;
using System.Threading;

namespace nsVeldeRel
{
	///<summary>
	/// Utility class for the Communication with the PelreTix in
	/// asynchronous mode.
	/// You can use this class directly, but there are only minimal checks.
	///</summary>
	internal class CAlienListener
	{
		private static readonly Object moPadLock = new Object();

		#region Events
		//Events
		internal delegate void SMessageReceivedDelegate(string msg);
		private SMessageReceivedDelegate OnSMessageReceived;
		internal event SMessageReceivedDelegate SMessageReceived
		{
			add { lock (this) { OnSMessageReceived += value; } }
			remove { lock (this) { OnSMessageReceived -= value; } }
		}

		internal delegate void ConnectionEstablishedDelegate(string id);
		private ConnectionEstablishedDelegate OnConnectionEstablished;
		internal event ConnectionEstablishedDelegate ConnectionEstablished
		{
			add { lock (this) { OnConnectionEstablished += value; } }
			remove { lock (this) { OnConnectionEstablished -= value; } }
		}

		internal delegate void ConnectionEndedDelegate(string id);
		private ConnectionEndedDelegate OnConnectionEnded;
		internal event ConnectionEndedDelegate ConnectionEnded
		{
			add { lock (this) { OnConnectionEnded += value; } }
			remove { lock (this) { OnConnectionEnded -= value; } }
		}

		internal delegate void ListeningStartedDelegate();
		private ListeningStartedDelegate OnListeningStarted;
		internal event ListeningStartedDelegate ListeningStarted
		{
			add { lock (this) { OnListeningStarted += value; } }
			remove { lock (this) { OnListeningStarted -= value; } }
		}

		internal delegate void ListeningStoppedDelegate();
		private ListeningStoppedDelegate OnListeningStopped;
		internal event ListeningStoppedDelegate ListeningStopped
		{
			add { lock (this) { OnListeningStopped += value; } }
			remove { lock (this) { OnListeningStopped -= value; } }
		}

		internal event SocketErrorDelegate SocketError
		{
			add { lock (this) { OnSocketError += value; } }
			remove { lock (this) { OnSocketError -= value; } }
		}
		#endregion Events

		internal Socket mSock;

		//network related stuff
		private int miPort = 7797;
		private string msIPAddress;
		private System.Net.IPAddress[] maIPAddresses = null;
		private Hashtable mhtConnections;

		//Connections
		private ArrayList malIDs;

		//dispatching 
		private string msTerminator = "\0";
		private string msMessage = "";

		//Thread obj
		private Thread mThreadObj;

		//flags
		internal volatile bool mbEndLoop = false;
		private volatile bool mbIsListening = false;
		private volatile bool mbConnected = false;
		private int miMaxConnections = 1000;

		///
		///synchronisation and related stuff
		internal ManualResetEvent mAsyncDone = new ManualResetEvent(false);

		internal CAlienListener()
		{
			resolveAddresses();
			commonConstructor();
		}

		internal CAlienListener(int port)
		{
			miPort = port;
			resolveAddresses();
			commonConstructor();
		}

		internal CAlienListener(int port, string address)
		{
			miPort = port;
			this.msIPAddress = address;
			commonConstructor();
		}

#if DEBUG
		~CAlienListener()
		{
			this.Dispose();
		}
#endif

		private void commonConstructor()
		{
		}

		internal void Dispose()
		{
			//terminate thread
			try
			{
				if (mSock != null)
				{
					if (mSock.Connected)
						mSock.Shutdown(SocketShutdown.Both);
					mSock.Close();
				}

				if ((ThreadObj != null) && (ThreadObj.IsAlive))
					ThreadObj.Abort();
			}
			catch (ThreadAbortException)
			{ }
			finally
			{
				System.Threading.Thread.Sleep(1000);
			}
		}

		//Properties
		internal int Port
		{
			set
			{
				if (mbIsListening)
					throw (new Exception("Can't change port while listening"));
				lock (CAlienListener.moPadLock)
					miPort = value;
			}
			get
			{
				return miPort;
			}
		}

		internal string IPAddressString
		{
			set
			{
				if (mbIsListening)
					throw (new Exception("Can't change IP Addres while listening"));
				lock (CAlienListener.moPadLock)
					msIPAddress = value;
			}
			get
			{
				return msIPAddress;
			}
		}

		internal ArrayList IPAddressList
		{
			get
			{
				return maIPAddresses == null ? null : new ArrayList(maIPAddresses);
			}
		}

		internal string MessageTerminator
		{
			set
			{
				lock (moPadLock)
					msTerminator = value;
			}
			get
			{
				return msTerminator;
			}
		}

		internal int MaxConnections
		{
			set 
			{
				lock (moPadLock)
					miMaxConnections = value; 
			}
			get
			{
				return miMaxConnections;
			}
		}

		internal SortedList ActiveConnections
		{
			get
			{
				SortedList slRetVal = null;
				lock (moPadLock)
					slRetVal = new SortedList(mhtConnections);
				return slRetVal;
			}
		}

		internal int ActiveConnectionsCount
		{
			get
			{
				int iRetVal;
				lock (moPadLock)
					iRetVal = mhtConnections.Count;
				return iRetVal;
			}
		}

		internal ArrayList IDs
		{
			set 
			{
				lock (moPadLock)
					malIDs = value; 
			}
			get
			{
				ArrayList alRetVal = null;
				lock (moPadLock)
					alRetVal = malIDs;
				return alRetVal;
			}
		}

		internal Thread ThreadObj
		{
			get
			{
				if (mThreadObj != null)
					return mThreadObj;
				else
					return null;
			}
		}


		internal string Msg
		{
			get
			{
				return this.msMessage;
			}
			set
			{
				msMessage = value;
			}

		}

		internal Socket SockObj
		{
			get
			{
				return mSock;
			}

			set
			{
				mSock = value;
			}
		}

		internal bool Connected
		{
			get
			{
				return mbConnected;
			}

			set
			{
				mbConnected = value;
			}
		}

				//API
		internal void StartListening()
		{

			//if we are currently listening...
			//kill sockets if still alive etc
			if(mSock!=null)
			{
				// A listening socket is never Connected, so it is closed either way.
				if (mSock.Connected)
					mSock.Shutdown(SocketShutdown.Both);
				mSock.Close();

				mSock = null;			
			}

			//kill connections
			if (malIDs != null)
			{
				for (int i = 0;i<IDs.Count;i++)
				{
					string currentID = (string)IDs[i];
					Socket connectedSock = ((StateObject)mhtConnections[currentID]).workSocket;
					if((connectedSock!=null)&&(connectedSock.Connected) )
					{
						((StateObject)mhtConnections[currentID]).workSocket.Shutdown(SocketShutdown.Both);
						((StateObject)mhtConnections[currentID]).workSocket.Close();
					}
					
				}
			}
			//kill the listener and thread
			killListener();

			if ((mThreadObj != null) && (mThreadObj.IsAlive))
			{
				mThreadObj.Abort();
				System.Threading.Thread.Sleep(1000);
			}

			//initialize data structures
			mhtConnections = new Hashtable(10);
			malIDs = new ArrayList();

			//create a socket
			IPEndPoint localEP= new IPEndPoint(IPAddress.Parse(msIPAddress), miPort);
			mSock = new Socket(AddressFamily.InterNetwork,SocketType.Stream, ProtocolType.Tcp);
			mSock.Blocking = true;
			mSock.SetSocketOption(SocketOptionLevel.Socket,SocketOptionName.ReuseAddress, 1);			

			//start a background thread
			ThreadStart ts = new ThreadStart(runListener);
			mThreadObj = new Thread(ts);
			mThreadObj.Name = "Alien TCP Server Thread";
			mThreadObj.IsBackground = true;
			mbEndLoop = false;
			//bind a endpoint and start listening
			mSock.Bind(localEP);
			mSock.Listen(miMaxConnections); //backlog; 
			mbIsListening = true;

			//start the thread
			mThreadObj.Start();
			Thread.Sleep(10); //give it a break
			//call delegate
			if ( OnListeningStarted != null)
				this.OnListeningStarted();
		}


		internal void StopListening()
		{			
				try
				{
					//close the listening socket			
					if(mSock!=null)
					{
						// A listening socket is never Connected, so it is closed either way.
						if (mSock.Connected)
							mSock.Shutdown(SocketShutdown.Both);
						mSock.Close();

						mSock = null;			
					}

					lock (moPadLock)
					{
						//close active connections
						for (int i = 0;i<IDs.Count;i++)
						{
							string currentID = (string)IDs[i];
							Socket connectedSock = ((StateObject)mhtConnections[currentID]).workSocket;
							if((connectedSock!=null)&&(connectedSock.Connected) )
							{
								connectedSock.Shutdown(SocketShutdown.Both);
								connectedSock.Close();
							}
				
						}

						//kill active connections
						this.mhtConnections.Clear();
						this.IDs.Clear();
					}
					//tell the thread to stop
					killListener();
					Thread.Sleep(10); //give it a break			
					//set state flag
					mbIsListening = false;
        			//call delegate
					if ( OnListeningStopped != null)
						this.OnListeningStopped();

				}
				catch(Exception)
				{}
				return;
		}
		#region "private methods"

		private void resolveAddresses()
		{
			IPHostEntry ipEntry = Dns.Resolve(Dns.GetHostName());		
			maIPAddresses = ipEntry.AddressList; 
		}
		
		private void killListener()
		{
			try
			{
				mbIsListening = false;
				if (mThreadObj != null)
				{
					if (mThreadObj.IsAlive)
					{
						mbEndLoop = true;
						this.mAsyncDone.Set();
						System.Threading.Thread.Sleep(10);
					}

					if (mThreadObj != null)
						mThreadObj = null;
				}
			}
			catch (Exception)
			{}
		}

		private void runListener()
		{
			try
			{		
				mThreadObj = Thread.CurrentThread; 
				while(!mbEndLoop)
				{
					if(mbIsListening)
					{
						StateObject soIn = new StateObject();					
						this.mAsyncDone.Reset();
						soIn.workSocket = mSock;
						mSock.BeginAccept( new AsyncCallback(acceptCallback), soIn);
						mAsyncDone.WaitOne();
					}
				}
			}
			catch(ObjectDisposedException)
			{}
			catch(Exception e)
			{
				this.mbEndLoop = true;
				this.mAsyncDone.Set();
				this.mbIsListening = false;
				if(OnSocketError != null)
					this.OnSocketError("Exception in CAlienListener.runListener(): " + e.Message);
			}
			mbIsListening = false;
			mThreadObj = null;
		}

		private void acceptCallback(IAsyncResult ar)
		{
			Socket workSocket = null;
			try
			{
				//alright, the main listener received a request and we have to get the connected socket
				//first, see if we really are supposed to get a connection
				StateObject wso = ((StateObject) ar.AsyncState);
				if ((wso!=null)&&(wso.workSocket !=null))
				{
					workSocket = wso.workSocket;
					//we are, get him
					Socket acceptedSocket = workSocket.EndAccept(ar);
					//give him a ID (GUID) and acceptConnection 
					wso.id = getGUID();
					wso.workSocket = acceptedSocket;
					this.acceptConnection(wso);
				}
				return;
			}
			catch(Exception e)
			{
				if(OnSocketError != null)
					this.OnSocketError("Exception in CAlienListener.acceptCallback(): " + e.Message);
				return;
			}
			finally
			{
				mAsyncDone.Set();
			}
		}

		private string getGUID()
		{
			return System.Guid.NewGuid().ToString();
		}

		private void acceptConnection(StateObject cn)
		{
			String id = cn.id;

			//put this connection in the list of active connection
			//add information about accepted connection
			cn.lastConnectionTime = System.DateTime.Now;

			try
			{
				lock (mhtConnections.SyncRoot)
				{
					lock (this.IDs.SyncRoot)
					{
						mhtConnections.Add(cn.id,cn);
						this.IDs.Add(cn.id);
					}
				}

				//call callback
				if(this.OnConnectionEstablished!=null)
					this.OnConnectionEstablished(id);

				//fire up an asyncronous receive
				cn.workSocket.BeginReceive(cn.buffer, 0, StateObject.BUFFER_SIZE,
										SocketFlags.None, new AsyncCallback(this.receiveCallback), cn);
			}
			catch(Exception e)
			{
				if(OnSocketError != null)
					OnSocketError("Exception in CAlienListener.acceptConnection(): " + e.Message);
			}
		}

		/// <summary>
		/// callback for when data arrives; stores the dat and fires an event,
		//  if eom was detected
		/// </summary>
		/// <param name="ar"></param>
		private void receiveCallback(IAsyncResult ar)
		{
			Socket socket = null;
			StateObject state = (StateObject)ar.AsyncState;
			int numBytes = 0;

			if(state!=null)
				socket = state.workSocket;
			try
			{
				numBytes = socket.EndReceive(ar);
				if (numBytes > 0)
				{
					//if not, store the data				
					if (!mbEndLoop)
					{
						//store the data
						this.addData(state.id,Encoding.ASCII.GetString(state.buffer, 0, numBytes));
						//update timestamp
						string id = state.id;
						state.lastConnectionTime = System.DateTime.Now;
						lock (mhtConnections.SyncRoot)
							mhtConnections[id] = state;
						socket.BeginReceive(state.buffer, 0, StateObject.BUFFER_SIZE,
											  SocketFlags.None, new AsyncCallback(this.receiveCallback), state);
					}
				}

				//if 0 bytes are read, the connection is closed 
				else
				{
					socket.Close();
					this.removeConnection(state.id);
				}

			}
			catch(ObjectDisposedException)
			{
				removeConnection(state.id);
			}
			catch(Exception e)
			{
				// The receive chain ends here, so the connection is closed and forgotten.
				socket.Close();
				removeConnection(state.id);
				if(OnSocketError != null)
					OnSocketError("Exception in CAlienListener.receiveCallback(): " + e.Message);
			}
		}

		/// <summary>
		/// adds data that has already been received; and fires an event
		/// if EOM was found
		/// </summary>
		/// <param name="id"></param>
		/// <param name="data"></param>
		private void addData(string id, string data)
		{
			bool eom = false;
			string msg = "";
			lock (mhtConnections[id])
			{
				try
				{
					msg = ((StateObject)mhtConnections[id]).msg + data;
					// Everything up to the last terminator is complete; the rest waits for more data.
					int end = msg.LastIndexOf(this.msTerminator, StringComparison.Ordinal);
					if (end >= 0)
					{
						((StateObject)mhtConnections[id]).msg = msg.Substring(end + msTerminator.Length);
						msg = msg.Substring(0, end + msTerminator.Length);
						eom = true;
					}
					else
					{
						((StateObject)mhtConnections[id]).msg = msg;
					}
				}
				catch(Exception e)
				{
					if(OnSocketError != null)
						OnSocketError("Exception in CAlienListener.addData(): " + e.Message);
				}
			}
			//if we encountered an EOM, fire the event for each message
			//and clear the buffer
			if (eom)
				if(OnSMessageReceived != null)
				{
					foreach (string m in msg.Split(new string[] { msTerminator }, StringSplitOptions.RemoveEmptyEntries))
						OnSMessageReceived( id + " " + m + msTerminator);
				}
		}

		/// <summary>
		/// remove connection
		/// </summary>
		/// <param name="id"></param>
		private void removeConnection(string id)
		{
			try
			{
				lock (mhtConnections.SyncRoot)
				{
					//delete it from the hashtable
					if (this.mhtConnections.Contains(id))
						this.mhtConnections.Remove(id);
				}

				//delete the ID from the ID array
				lock (IDs.SyncRoot)
				{
					for (int i=0; i<IDs.Count;i++)
						if ((string)IDs[i] == id)
						{
							IDs.Remove(id);
							break;
						}
				}

				//call delegate
				if(this.OnConnectionEnded!=null)
					OnConnectionEnded(id);
				return;
			}
			catch(Exception e)
			{
				if(OnSocketError != null)
					OnSocketError("Exception in CAlienListener.removeConnection(): " + e.Message);
				return;
			}
		}


		#endregion private methods

		//async networking stuff
		internal delegate void SocketErrorDelegate(string msg);
		private SocketErrorDelegate OnSocketError;

		internal delegate void MessageSentDelegate(string msg);
	}

}
