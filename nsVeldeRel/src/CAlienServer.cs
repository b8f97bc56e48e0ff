using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Collections;

namespace nsVeldeRel
{
	/// <summary>
	/// Communicates with the Pelretix in asynchronous mode.
	/// The events are defined here.
	/// </summary>
	/// 
	[Guid("3902258C-EC64-4f13-A5CB-CE322BDD5440")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfacesAttribute(typeof(IAlienServerEvents))]
	public class CAlienServer:IAlienServerCOM,IDisposable
	{
		CAlienListener mListener;

		#region Events

		public delegate void ServerMessageReceivedEventHandler(string msg);
		private ServerMessageReceivedEventHandler OnMessageReceived;
		public event ServerMessageReceivedEventHandler ServerMessageReceived
 		{
			add    { lock (this) { OnMessageReceived += value; } }
			remove { lock (this) { OnMessageReceived -= value; } }
		}

		public delegate void ServerConnectionEstablishedEventHandler(string id);
		private ServerConnectionEstablishedEventHandler OnConnectionEstablished;
		public event ServerConnectionEstablishedEventHandler ServerConnectionEstablished
 		{
			add    { lock (this) { OnConnectionEstablished += value; } }
			remove { lock (this) { OnConnectionEstablished -= value; } }
		}

		public delegate void ServerConnectionEndedEventHandler(string id);
		private ServerConnectionEndedEventHandler OnConnectionEnded;
		public event ServerConnectionEndedEventHandler ServerConnectionEnded
 		{
			add    { lock (this) { OnConnectionEnded += value; } }
			remove { lock (this) { OnConnectionEnded -= value; } }
		}

		public delegate void ServerListeningStartedEventHandler(); 
		private ServerListeningStartedEventHandler OnListeningStarted;
		public event ServerListeningStartedEventHandler ServerListeningStarted
 		{
			add    { lock (this) { OnListeningStarted += value; } }
			remove { lock (this) { OnListeningStarted -= value; } }
		}

		public delegate void ServerListeningStoppedEventHandler();
		private ServerListeningStoppedEventHandler OnListeningStopped;
		public event ServerListeningStoppedEventHandler ServerListeningStopped
		{
			add { lock (this) { OnListeningStopped += value; } }
			remove { lock (this) { OnListeningStopped -= value; } }
		}

		public delegate void ServerSocketErrorEventHandler(string msg);
		private ServerSocketErrorEventHandler OnSocketError;
		public event ServerSocketErrorEventHandler ServerSocketError
		{
			add { lock (this) { OnSocketError += value; } }
			remove { lock (this) { OnSocketError -= value; } }
		}
		#endregion Events

		#region Constructors

		public CAlienServer()
		{
			InitListener();
		}

		public CAlienServer(int port)
		{
			miPort = port;
			InitListener();
		}

		public CAlienServer(int port, string address)
		{
			miPort = port;
			msIPAddress = address;
			mListener = new CAlienListener(port,address);
			SubscribeToEvents();
			return;
		}


#if DEBUG
		~CAlienServer()
		{
			DestroyInstance();
		}
#endif
		#endregion Constructors

		public void Dispose()
		{
			DestroyInstance();
			GC.SuppressFinalize(this);
		}

		#region Listener event handlers

		private int miPort = 7797;
		private volatile bool mbListening = false;
		private string msIPAddress = "";
		private int miMaxNotifications = 100;
		private Queue mCurrentNotifications = new Queue();

		private void DestroyInstance()
		{
			mbListening = false;
            mListener.StopListening();
			System.Threading.Thread.Sleep(3000);			
			mListener.Dispose();
		}

		private void mListener_SMessageReceived(string msg)
		{
			INotifyInfo NI;

			// if nobody handles the message, parse it into a
			// notification and keep it for later retrieval
			ServerMessageReceivedEventHandler handler = OnMessageReceived;
			if(handler!=null && mbListening)
			{
				handler(msg);
			}
			else
			{
				lock (mCurrentNotifications.SyncRoot) 
				{
					this.ParseNotification(msg, out NI);

					if(mCurrentNotifications.Count < miMaxNotifications)
					{
						mCurrentNotifications.Enqueue(NI);
					}
				}
			
			}
		}

		private void mListener_ConnectionEstablished(string id)
		{
			if(OnConnectionEstablished!=null && mbListening)
			{
				OnConnectionEstablished(id);
			}
		}

		private void mListener_ConnectionEnded(string id)
		{
			if (OnConnectionEnded != null && mbListening)
			{
				OnConnectionEnded(id);
			}
		}

		private void mListener_ListeningStarted()
		{
			if (OnListeningStarted != null && mbListening)
			{
				OnListeningStarted();
			}
		}
		
		private void mListener_ListeningStopped()
		{
			if (OnListeningStopped != null)
			{
				OnListeningStopped();
			}
		}

		private void mListener_SocketError(string msg)
		{
			if(OnSocketError!=null)
			{
				OnSocketError(msg);
			}
		}
			
		#endregion Listener event handlers
		#region Public Methods

		public void StartListening()
		{
			//if we are currently listening, shut down and start again
			if(mbListening == true)
			{
				StopListening();
			}
			
			if(msIPAddress.Length == 0)
			{
				throw(new Exception("IPAddress not defined"));
			}

			mListener.Port = miPort;
			mListener.IPAddressString = msIPAddress;

			mbListening = true;

			mListener.StartListening();
			return;
		}
	
		public void StopListening()
		{ 
			mbListening = false;
			mListener.StopListening();
			return;
		}

		#endregion Public Methods

		#region Tag Reading and Controlling functions

		/// <summary>
		/// Parse notification - extract Tag, Reader and I/O info
		/// </summary>
		/// <param name="sNotification"></param>
		/// <param name="oNotifyInfo"></param>
		///<remarks>see also <seealso cref="CAlienServer.ParseNotification"/>
		///</remarks>
		/// <returns>
		/// 0 if Notofication can't be parsed
		/// -1 if Reader Monitor Response
		/// else, number of tags in list
		/// </returns>
		public int ParseNotification(string sNotification, out INotifyInfo oNotifyInfo)
		{
			NotifyInfo NI;
			int iRetVal = AlienUtils.ParseNotification(sNotification, out NI);
			oNotifyInfo = NI;
			return iRetVal;
		}


		/// <summary>
		/// Get notifications that were received since last call
		/// </summary>
		/// <param name="ni"></param>
		///<remarks>see also <seealso cref="CAlienServer.GetCurrentNotifications"/>
		///</remarks>
		public int GetCurrentNotifications(out INotifyInfo[] ni)
		{			
			int cnt = 0;

			lock (mCurrentNotifications.SyncRoot) 
			{
				cnt = mCurrentNotifications.Count;

				ni = new NotifyInfo[cnt];

				if(cnt > 0)
				{
					for(int i=0;i<cnt;i++)
					{
						ni[i]=new NotifyInfo((NotifyInfo)mCurrentNotifications.Dequeue());
					}
				}
			}

			return cnt;
		}

		/// <summary>
		/// Get IP address
		/// </summary>
		///<param name="allIPAddresses"></param>
		///<returns></returns>
		public int GetAllIPAddressesStrings(out string[] allIPAddresses)
		{
			if(mListener.IPAddressList!=null)
			{
				ArrayList IPAddresses = mListener.IPAddressList;

				int count = IPAddresses.Count;
				allIPAddresses = new string[count];
				for(int i=0;i<count;i++)
				{
					allIPAddresses[i] = ((IPAddress)IPAddresses[i]).ToString();
				}
				return count;
			}

			allIPAddresses=null;
			return 0;
		}

		#endregion Tag Reading and Controlling functions

		#region private functions

		private void InitListener()
		{
			mListener = new CAlienListener();
			SubscribeToEvents();
			mListener.Port = miPort;
			msIPAddress = ((IPAddress)mListener.IPAddressList[0]).ToString();	
			return;
		}

		private void SubscribeToEvents()
		{
			//subscribe to CAlienListener events 
			mListener.SMessageReceived += new CAlienListener.SMessageReceivedDelegate(mListener_SMessageReceived);
			mListener.ConnectionEstablished +=  new CAlienListener.ConnectionEstablishedDelegate(mListener_ConnectionEstablished);
			mListener.ConnectionEnded += new CAlienListener.ConnectionEndedDelegate(mListener_ConnectionEnded);
			mListener.ListeningStarted+= new CAlienListener.ListeningStartedDelegate(mListener_ListeningStarted);
			mListener.ListeningStopped+= new CAlienListener.ListeningStoppedDelegate(mListener_ListeningStopped);
			mListener.SocketError+= new CAlienListener.SocketErrorDelegate(mListener_SocketError);
		}
		#endregion private functions

		#region Properties
		public int Port
		{
			set
			{ 
				if(mbListening==false)
				{
					miPort = value;
					mListener.Port = miPort;
				}
				else
				{
					throw(new Exception("Can't change port when listening."));
				}
			}
			get
			{ return miPort; }
		}

		public string IPAddressString
		{
			set
			{
				if(mbListening==false)
				{
					msIPAddress = value;
					mListener.IPAddressString = value;
				}
				else
				{
					throw(new Exception("Can't change IP Address when listening."));
				}
			}
			get
			{
				return msIPAddress;
			}
		}

		public System.Collections.ArrayList IPAddresses
		{
			get
			{
				if(mListener.IPAddressList!=null)
					return new ArrayList(mListener.IPAddressList);
				else
					return null;
			}
		}

		public bool IsListening
		{
			get { return mbListening; }
		}

		public int MaxNotifications
		{
			set { miMaxNotifications = value; }
			get { return miMaxNotifications; }
		}
		
		public int ActiveConnectionsCount
		{
			get { return mListener.ActiveConnectionsCount; }
		}
		#endregion Properties
	}	
}
