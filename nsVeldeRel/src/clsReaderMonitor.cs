/*
 * Tracks reader devices reachable over serial ports and over the network, and reports changes
 * through events. Network readers come from heartbeat messages delivered by a CMonitorSocket; each
 * message adds or replaces an entry keyed by IP address and telnet port. A periodic timer ages
 * those entries and drops any whose heartbeat is overdue; when ComPortsMonitoring is on, the same
 * timer also probes every registry COM port by connecting to it. StartListening must be called
 * before the timer or socket do anything. Each reader dictionary has its own lock, and all readers
 * of a dictionary take that lock.
 */
using System;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Timers; //timers  auto multithreading
using System.Runtime.InteropServices; //COM visibility

namespace nsVeldeRel
{
	[Guid("63BB3EE7-1123-4100-93E0-E89D70AC10C7")]
	[ComSourceInterfaces(typeof(IAlienMonitoringEvents))]
	[ClassInterface(ClassInterfaceType.None)]
	public class clsReaderMonitor:IReaderMonitorCOM, IDisposable
	{
		private System.Timers.Timer mTimer;
		private CMonitorSocket mMonitor;

		/// <summary>
		/// miUpdateInterval is in milliseconds; miPort is the heartbeat listening port passed to
		/// mMonitor.Open.
		/// </summary>
		private int
			miUpdateInterval = 1000,
			miPort = 3988;

		/// <summary>
		/// mbInsideElapsed keeps a tick from running while another tick is still inside
		/// mTimer_Elapsed; mbMonitoring is the on/off state reported by IsListening.
		/// </summary>
		volatile private bool
			mbInsideElapsed = false,
			mbComPortsMonitoring = false,
			mbNetworkMonitoring = true,
			mbMonitoring = false;

		/// <summary>
		/// Serial readers, keyed by the port name as the registry returns it; guarded by
		/// moSerialPadLock.
		/// </summary>
		private ListDictionary
			mldComReaders = new ListDictionary();
		
		/// <summary>
		/// Network readers, keyed by the IP address and telnet port joined by a colon; guarded by
		/// moNetworkPadLock.
		/// </summary>
		private System.Collections.Specialized.HybridDictionary
			mhdNetworkReaders = new HybridDictionary();

		volatile private bool
			mbCheckingComPorts = false;

		/// <summary>
		/// Taken only by ClearAllReaders, around the network lock and then the serial lock.
		/// </summary>
		private object 
			moPadLock = new object();
		private object
			moNetworkPadLock = new object();
		private object
			moSerialPadLock = new object();

		public delegate void ReaderAddedEventHandler(IReaderInfo data);
		public event ReaderAddedEventHandler ReaderAdded;

		public delegate void ReaderRemovedEventHandler(IReaderInfo data);
		public event ReaderRemovedEventHandler ReaderRemoved;

		public delegate void ReaderRenewedEventHandler(IReaderInfo data);
		public event ReaderRenewedEventHandler ReaderRenewed;

		public delegate void ReaderListUpdatedEventHandler();
		public event ReaderListUpdatedEventHandler ReaderListUpdated;

		public delegate void ReaderAddedOnSerialEventHandler(IReaderInfo data);
		public event ReaderAddedOnSerialEventHandler ReaderAddedOnSerial;

		public delegate void ReaderAddedOnNetworkEventHandler(IReaderInfo data);
		public event ReaderAddedOnNetworkEventHandler ReaderAddedOnNetwork;

		public delegate void ReaderRemovedOnSerialEventHandler(IReaderInfo data);
		public event ReaderRemovedOnSerialEventHandler ReaderRemovedOnSerial;

		public delegate void ReaderRemovedOnNetworkEventHandler(IReaderInfo data);
		public event ReaderRemovedOnNetworkEventHandler ReaderRemovedOnNetwork;

		public delegate void ReaderRenewedOnSerialEventHandler(IReaderInfo data);
		public event ReaderRenewedOnSerialEventHandler ReaderRenewedOnSerial;

		public delegate void ReaderRenewedOnNetworkEventHandler(IReaderInfo data);
		public event ReaderRenewedOnNetworkEventHandler ReaderRenewedOnNetwork;

		private void mMonitor_MessageReceived(object sender, string data)
		{
			// Messages of zero or one character are dropped before parsing.
			if(data.Length > 1)
				ManageNewMessage(data);
		}

		/// <summary>
		/// The timer is created stopped; StartListening starts it. Each tick stops and restarts it,
		/// so AutoReset alone never causes overlapping ticks.
		/// </summary>
		public clsReaderMonitor()
		{
			mMonitor = new CMonitorSocket();

			mTimer = new System.Timers.Timer(miUpdateInterval);
			mTimer.Elapsed += new System.Timers.ElapsedEventHandler(mTimer_Elapsed);
			mTimer.AutoReset = true;
		}
		
		public void Dispose()
		{
			mMonitor.Close();
			mTimer.Stop();
			mTimer.Close();
		}

		public void ClearAllReaders()
		{
			// Takes the network lock, then the serial lock, one after the other; other code takes
			// these two locks separately.
			lock(moPadLock)
			{
				lock(moNetworkPadLock)
				{
					mhdNetworkReaders.Clear();
				}
				lock(moSerialPadLock)
				{
					mldComReaders.Clear();
				}
			}
		}
		public void ClearNetworkReaders()
		{
			lock(moNetworkPadLock)
			{
				mhdNetworkReaders.Clear();
			}
		}
		public void ClearSerialReaders()
		{
			lock(moSerialPadLock)
			{
				mldComReaders.Clear();
			}
		}

		/// <summary>
		/// Builds one array with the serial readers first and the network readers after them. For
		/// example, with 2 serial and 3 network entries, the array has length 5 and the network
		/// readers sit at indices 2 to 4. The stored objects go in directly; no new ReaderInfo is
		/// built. Returns "" if any reader is present and "Empty" otherwise.
		/// </summary>
		public string GetReaderList(out IReaderInfo[] aReaderList)
		{
			int iComReaderscount = 0;
			int iNetworkReaderscount = 0;
			ReaderInfo[] comreaders = null;
			aReaderList = null;

			if(mldComReaders != null)
			{
				lock(moSerialPadLock)
				{
					iComReaderscount = mldComReaders.Count;
					comreaders = new ReaderInfo[iComReaderscount];
					int i = 0;
					foreach(object obj in mldComReaders.Values)
					{
						if(obj != null)
						{
							comreaders[i] = (ReaderInfo)obj;
							i++;
						}
					}
				}
			}
			if(mhdNetworkReaders != null)
			{
				lock(moNetworkPadLock)
				{
					// Despite its name, this holds the combined total, which sizes the output
					// array.
					iNetworkReaderscount = iComReaderscount + mhdNetworkReaders.Count;

					aReaderList = new ReaderInfo[iNetworkReaderscount];
				
					if(iComReaderscount > 0)
						comreaders.CopyTo(aReaderList, 0);

					if(mhdNetworkReaders.Count > 0)
					{
						int i = iComReaderscount;
						foreach(ReaderInfo obj in mhdNetworkReaders.Values)
						{
							if(obj != null)
							{
								aReaderList[i] = obj;
								i++;
							}
						}
					}
				}
			}
			if(aReaderList != null && aReaderList.Length > 0)
				return "";
			return "Empty";
		}
		/// <summary>
		/// Unlike GetReaderList, this builds a new ReaderInfo from each stored entry, so callers do
		/// not get the dictionary's own objects. The return value is the array length.
		/// </summary>
		public int GetReaderListOnSerial(out IReaderInfo[] aReaderList)
		{
			lock(moSerialPadLock)
			{
				aReaderList = new ReaderInfo[mldComReaders.Count];
				int i = 0;
				foreach(object obj in mldComReaders.Values)
				{
					if(obj != null)
					{
						aReaderList[i] = new ReaderInfo((ReaderInfo)obj);
						i++;
					}
				}
			}
			return aReaderList.Length;
		}
		public int GetReaderListOnNetwork(out IReaderInfo[] aReaderList)
		{
			lock(moNetworkPadLock)
			{
				aReaderList = new ReaderInfo[mhdNetworkReaders.Count];
				int i = 0;
				foreach(object obj in mhdNetworkReaders.Values)
				{
					if(obj != null)
					{
						aReaderList[i] = new ReaderInfo((ReaderInfo)obj);
						i++;
					}
				}
			}
			return aReaderList.Length;
		}

		public void StartListening()
		{
			// A second call while already listening does nothing.
			if(mbMonitoring)
				return;

			mbMonitoring = true;
			
			//networking
			if(mbNetworkMonitoring)
			{
				// A fresh socket is made on each start, so a socket closed by StopListening is not
				// reopened.
				mMonitor = new CMonitorSocket(); //new reference for the thread
				mMonitor.MessageReceived += new HeartbeatDelegate(mMonitor_MessageReceived);
				mMonitor.Open(miPort);
			}

			mTimer.Start();
		}
		public void StopListening()
		{
			mbMonitoring = false;

			if(mbNetworkMonitoring || mMonitor != null)
			{
				mMonitor.MessageReceived -= new HeartbeatDelegate(mMonitor_MessageReceived);
				mMonitor.Close(); //sets EndThread to true 
			}

			mTimer.Stop();
		}

		public string CheckComPorts()
		{
			// Another call that is still running makes this call return "" without probing.
			if(mbCheckingComPorts)
				return "";
			mbCheckingComPorts = true;
			
			ReaderInfo oReaderInfo = null;
			int iCount = 0;
			string strName;

			// A null port list ends the scan early and clears the guard flag itself, because the
			// try/finally has not been entered yet.
			string[] strports = AlienUtils.GetRegistryComs();
			if(strports == null)
			{
				mbCheckingComPorts = false;
				return "No reader found";
			}

			// Should a handler throw, the finally below still clears the guard.
			try
			{
				lock(moSerialPadLock)
				{
					foreach(string strPort in strports)
					{
						if(strPort == null)
							continue;
						// Every port is probed by a full connect, whether or not it is already
						// known.
						strName = checkThisComPort(strPort);

						if(mldComReaders.Contains(strPort))
						{
							// The event argument is built from the stored entry, so handlers do
							// not get the dictionary's own object.
							oReaderInfo = new ReaderInfo((ReaderInfo)mldComReaders[strPort]);

							if(strName.Length > 0)
							{
								iCount++;

								if(ReaderRenewedOnSerial != null)
									ReaderRenewedOnSerial(oReaderInfo);
								if(ReaderRenewed != null)
									ReaderRenewed(oReaderInfo);
							}
							else //no reader anymore! Remove it
							{
								// After one removal the loop ends, so any later ports are looked
								// at on the next call.
								mldComReaders.Remove(strPort);

								if(ReaderRemovedOnSerial != null)
									ReaderRemovedOnSerial(oReaderInfo);
								if(ReaderRemoved != null)
									ReaderRemoved(oReaderInfo);
								break;
							}
						}
						else if(strName.Length > 0)
						{
							iCount++;

							oReaderInfo = new ReaderInfo();
							oReaderInfo.Name = strName;
							// The digits after "COM" are the port number, e.g. 12 for "COM12"; strPort
							// is kept as the dictionary key and shown in IPAddress.
							oReaderInfo.ComPort = int.Parse(strPort.Substring(3));
							oReaderInfo.IPAddress = strPort;

							oReaderInfo.LatestHeartbeat = 0;

							oReaderInfo.InterfaceType = ComInterface.enumSerial;
						
							mldComReaders.Add(strPort, oReaderInfo);

							// New serial readers are always stored, but the Added events fire only
							// while ComPortsMonitoring is on. Renewed and Removed events above
							// fire regardless of that flag.
							if(mbComPortsMonitoring)
							{
								if(ReaderAddedOnSerial != null)
									ReaderAddedOnSerial(oReaderInfo);

								if(ReaderAdded != null)
									ReaderAdded(oReaderInfo);
							}
						}
					}
				}
			}
			finally
			{
				mbCheckingComPorts = false;
			}

			// iCount counts ports that answered with a name in this call, both known and new.
			if(iCount == 0)
				return "No reader found";

			return "";
		}

		/// <summary>
		/// Returns the reader name, or "" if Connect does not return exactly "Connected" or if
		/// anything throws. The port number comes from the characters after the first three of the
		/// port name.
		/// </summary>
		private string checkThisComPort(string name)
		{
			clsReader oReader = new clsReader();
			if(oReader.IsConnected)
				oReader.Disconnect();
			try
			{
				oReader.InitOnCom(int.Parse(name.Substring(3)));
				string strResult = oReader.Connect();
				if(strResult != "Connected")
					return "";

				string strName = oReader.ReaderName;

				oReader.Disconnect();

				return strName;
			}
			catch(System.Exception)
			{
				oReader.Disconnect();
				return "";
			}
			
		}

		private void mTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			// Ticks that arrive after StopListening, or during another tick, return at once.
			if(!mbMonitoring)
				return;

			if(mbInsideElapsed)
				return;
			mbInsideElapsed = true;

			try
			{
				if(mTimer != null)
				{
					// Stopping first keeps slow COM probes from being counted as extra intervals
					// while they run.
					mTimer.Stop();
	
					if(mbComPortsMonitoring)
						CheckComPorts();
				
					if(mbNetworkMonitoring)
						UpdateNetworkReaders();

					// Fires after every completed tick, whether or not anything changed.
					if(ReaderListUpdated != null)
						ReaderListUpdated();
				}
			}
			finally
			{
				// The timer is restarted, also after a probe or handler threw, only if
				// StopListening was not called during this tick.
				if(mTimer != null && mbMonitoring)
					mTimer.Start();

				mbInsideElapsed = false;
			}
		}

		private void ManageNewMessage(string data)
		{
			//construct a new ReaderInfo
			try
			{
				ReaderInfo oReaderInfo;

				// Every exception in parsing or in a handler is swallowed, so a bad heartbeat is
				// dropped with no report.
				AlienUtils.ParseAlienHeartbeat(data, out oReaderInfo);

				if(oReaderInfo != null)
				{
					oReaderInfo.ComPort = 0;
					// A new heartbeat replaces the stored entry with this object, whose counter is
					// 0, and that resets the ageing done in UpdateNetworkReaders.
					oReaderInfo.LatestHeartbeat = 0;
					oReaderInfo.InterfaceType = ComInterface.enumTCPIP;
					string strNetwork = oReaderInfo.IPAddress + ":" + oReaderInfo.TelnetPort.ToString();
					lock(moNetworkPadLock)
					{
						if(mhdNetworkReaders.Contains(strNetwork))
						{
							// A known reader is replaced without raising an event; its Renewed
							// events come from the timer tick.
							mhdNetworkReaders[strNetwork] = oReaderInfo;
						}
						else
						{
							mhdNetworkReaders.Add(strNetwork, oReaderInfo);
							if(mbNetworkMonitoring)
							{
								if(ReaderAddedOnNetwork != null)
									ReaderAddedOnNetwork(oReaderInfo);
								if(ReaderAdded != null)
									ReaderAdded(oReaderInfo);
							}
						}
					}
				}
			}
			catch(System.Exception)
			{
			}
		}
	

		private void UpdateNetworkReaders()
		{
			ReaderInfo oReaderInfo = null;
			int iCount = 0;
	
			lock(moNetworkPadLock)
			{
				// Keys are collected and removed after the loop because a HybridDictionary cannot
				// be changed while it is being enumerated.
				string[] strReadersToRemove = new string[mhdNetworkReaders.Count];

				foreach(string strKey in mhdNetworkReaders.Keys)
				{
					oReaderInfo = (ReaderInfo)mhdNetworkReaders[strKey];

					// Each tick adds one timer interval. With a 1000 ms interval and a
					// HeartBeatTime of 30, a reader that sends no heartbeat is removed on the 31st
					// tick, since 31000 > 30000.
					oReaderInfo.LatestHeartbeat += (int)mTimer.Interval;
					if(oReaderInfo.LatestHeartbeat > (oReaderInfo.HeartBeatTime * 1000))
					{
						strReadersToRemove[iCount] = strKey;
						iCount++;
						
						if(ReaderRemovedOnNetwork != null)
							ReaderRemovedOnNetwork(oReaderInfo);
						if(ReaderRemoved != null)
							ReaderRemoved(oReaderInfo);
					}
					else
					{
						if(ReaderRenewedOnNetwork != null)
							ReaderRenewedOnNetwork(oReaderInfo);
						if(ReaderRenewed != null)
							ReaderRenewed(oReaderInfo);
					}
				}

				for(int i=0;i<iCount;i++)
					mhdNetworkReaders.Remove(strReadersToRemove[i]);
			}
		}

		//----------------------------------------------------------------------
		#region Properties


		/// <summary>
		/// UDP port to listen for Heartbeat messages
		/// </summary>
		public int Port
		{
			get
			{
				return miPort;
			}
			set
			{
				// The new port is taken only when mMonitor.EndThread is true; otherwise the value
				// is dropped without notice.
				if(mMonitor.EndThread) //if thread is ended, else...wait for next action
					miPort = value;
			}
		}

		/// <summary>
		/// Tells when to update the reader list, every "x" miliseconds
		/// </summary>
		public int UpdateInterval
		{
			get
			{
				return miUpdateInterval;
			}
			// Changes the timer right away, and with it how much is added to each network reader's
			// heartbeat counter per tick.
			set
			{
				mTimer.Interval = value;
				miUpdateInterval = value;
			}
		}

		/// <summary>
		/// Tells to monitor network readers (UDP Heartbeat)
		/// </summary>
		public bool NetworkMonitoring
		{
			get
			{
				return mbNetworkMonitoring;
			}
			// Read at StartListening to decide whether to open the socket, and at each tick to
			// decide whether to age network readers.
			set
			{
				mbNetworkMonitoring = value;
			}
		}

		/// <summary>
		/// Tells to monitor serial readers
		/// </summary>
		public bool ComPortsMonitoring
		{
			get
			{
				return mbComPortsMonitoring;
			}
			set
			{
				mbComPortsMonitoring = value;
			}
		}

		public bool IsListening
		{
			get 
			{ 
				return mbMonitoring; 
			}
		}

		#region Thread Synchronization 
		public object SynchronizingObject
		{
			get
			{
				return mTimer.SynchronizingObject;
			}
			// The value must implement ISynchronizeInvoke or the cast throws. It decides where
			// timer ticks, and the events raised from them, run; it does not affect events raised
			// from MessageReceived.
			set
			{
				mTimer.SynchronizingObject = (ISynchronizeInvoke)value;
			}
		}
		#endregion

		#endregion



	}
}
