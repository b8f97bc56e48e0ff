/*
 * Base class for a tag reader whose commands and settings are text requests sent through the
 * virtual SendReceive, always with bPrompt false. Each getter sends "Get <name>" and returns the
 * reply; each setter sends "Set <name>=<value>" and discards the reply. Subclasses override
 * Connect, Disconnect, Dispose and SendReceive to supply the actual link, and they read and set
 * the protected connection fields declared here. Until SendReceive is overridden, every command
 * returns an empty string.
 */
using System;
using System.Collections;

namespace nsVeldeRel
{
	/// <summary>
	/// Overview of the CBaseReader class(COMPONENT)
	/// 
	/// The 8800 reader polls for tag(s) using an antenna.
	/// The reader pushes data to the host computer.
	/// 
	/// There are SendReceive member functions to command
	/// the reader and obtain a response code.
	/// </summary>
	public class CBaseReader : IDisposable
	{
		/// <summary>
		/// Handler signatures for the reader events; only ReaderStateChanged passes a Hashtable,
		/// and the others pass text or nothing.
		/// </summary>
		public delegate void ConnectedEventHandler();
		public delegate void DataReceivedEventHandler(string data);
		public delegate void MessageReceivedEventHandler(string data);
		public delegate void DisconnectedEventHandler(string data);
		public delegate void ReaderStateChangedEventHandler(Hashtable state);
		/// <summary>
		/// The events are virtual so a subclass can supply its own add/remove logic; nothing in
		/// this class raises them.
		/// </summary>
		public virtual event DataReceivedEventHandler DataReceived;
		public virtual event MessageReceivedEventHandler MessageReceived;
		public virtual event ConnectedEventHandler Connected;
		public virtual event DisconnectedEventHandler Disconnected;
		public virtual event ReaderStateChangedEventHandler ReaderStateChanged;

		#region variables referenced in classes that inherit from this object
		/// <summary>
		/// Connection settings and flags kept in step by subclasses; the serial defaults are 115200
		/// baud on "COM1:".
		/// </summary>
		protected internal bool mbDisposing=false;
		protected internal bool mbConnected=false;
		protected internal int miBaudRate = 115200;
		/// <summary>
		/// Holds a port name that ends with a colon when it is set through SerialPort.
		/// </summary>
		protected internal string msComPort="COM1:";
		protected internal int miComTimeout=4000;
		protected internal bool mbInSendReceive=false;
		protected internal Queue mQUpdateFlags=new Queue();
		#endregion

		public CBaseReader()
		{
		}

		/// <summary>
		/// Connect to the reader
		/// </summary>
		/// <returns>error message from overriding function</returns>
		public virtual string Connect()
		{
			// The base class has no link, so it reports an empty error message.
			return("");
		}

		/// <summary>
		/// Disconnect from the reader
		/// </summary>
		/// <returns>error message from overriding function</returns>
		public virtual string Disconnect()
		{
			return("");
		}
		public virtual void Dispose ()
		{
		}
		/// <summary>
		/// Every command wrapper below calls this method; in the base class it returns an empty
		/// reply, so string getters yield "" and the int getters throw.
		/// </summary>
		public virtual string SendReceive (string command, bool bPrompt)
		{
			return("");
		}
		public string Reboot()
		{
			return(SendReceive("Reboot", false));
		}
		public string WakeTag()
		{
			return(SendReceive("Wake", false));
		}
		public string SleepTag()
		{
			return(SendReceive("Sleep", false));
		}
		public string ProgramTag(string sID)
		{
			// Unlike the Set properties, the tag commands put spaces around '='.
			return (SendReceive("Program Tag = " + sID, false));
		}
		public string VerifyTag()
		{
			return(SendReceive("Verify Tag", false));
		}
		public string EraseTag()
		{
			return(SendReceive("Erase Tag", false));
		}
		public string LockTag(string sPass)
		{
			return(SendReceive("Lock Tag = "+ sPass, false));
		}
		public string KillTag(string sID, string sPass)
		{
			// The ID and password travel in one command and are separated by a single space.
			return(SendReceive("Kill Tag = " + sID + " " + sPass, false));
		}
		public string ReaderName
		{
			get
			{
				return(SendReceive("Get ReaderName", false));
			}
			set
			{
				// The reader's reply to a Set command is discarded, so a rejected value goes
				// unnoticed here.
				SendReceive("Set ReaderName = " + value, false);
			}
		}
		public string ReaderType
		{
			get
			{
				return(SendReceive("Get ReaderType", false));
			}
		}
		public virtual string ReaderVersion
		{
			get
			{
				return(SendReceive("Get ReaderVersion", false));
			}
		}
		public string ReaderNumber
		{
			get
			{
				return(SendReceive("Get ReaderNumber", false));
			}
			set
			{
				SendReceive("Set ReaderNumber=" + value, false);
			}
		}
		public string Timer
		{
			get
			{
				return(SendReceive("Get Timer", false));
			}
		}
		/// <summary>
		/// Reads and writes the reader clock with the "Time" command and passes the text through
		/// unparsed.
		/// </summary>
		public string DateTime
		{
			get
			{
				return(SendReceive("Get Time", false));
			}
			set
			{
				SendReceive("Set Time=" + value, false);
			}
		}
		public string PersistTime
		{
			get
			{
				return(SendReceive("Get PersistTime", false));
			}
			set
			{
				SendReceive("Set PersistTime=" + value, false);
			}
		}
		public string AcquireMode
		{
			get
			{
				return(SendReceive("Get AcquireMode", false));
			}
			set
			{
				SendReceive("Set AcquireMode=" + value, false);
			}
		}
		public string TagListFormat
		{
			get
			{
				return(SendReceive("Get TagListFormat", false));
			}
			set
			{
				SendReceive("Set TagListFormat=" + value, false);
			}
		}
		public string AcqCycles
		{
			get
			{
				return(SendReceive("Get AcqCycles", false));
			}
			set
			{
				SendReceive("Set AcqCycles=" + value, false);
			}
		}
		public string AcqCount
		{
			get
			{
				return(SendReceive("Get AcqCount", false));
			}
			set
			{
				SendReceive("Set AcqCount=" + value, false);
			}
		}
		public string AcqEnterWakeCount
		{
			get
			{
				return(SendReceive("Get AcqEnterWakeCount", false));
			}
			set
			{
				SendReceive("Set AcqEnterWakeCount=" + value, false);
			}
		}
		public string AcqExitWakeCount
		{
			get
			{
				return(SendReceive("Get AcqExitWakeCount", false));
			}
			set
			{
				SendReceive("Set AcqExitWakeCount=" + value, false);
			}
		}
		public string AcqSleepCount
		{
			get
			{
				return(SendReceive("Get AcqSleepCount", false));
			}
			set
			{
				SendReceive("Set AcqSleepCount=" + value, false);
			}
		}
		public string Mask
		{
			get
			{
				return(SendReceive("Get Mask", false));
			}
			set
			{
				SendReceive("Set Mask=" + value, false);
			}
		}
		public int ProgReadAttempts
		{
			get
			{
				// Int32.Parse throws FormatException when the reply is empty or not numeric, and
				// OverflowException when it is out of range.
				return(Int32.Parse(SendReceive("Get ProgReadAttempts", false)));
			}
			set
			{
				SendReceive("Set ProgReadAttempts=" + value.ToString(), false);
			}
		}
		public int ProgEraseAttempts
		{
			get
			{
				return(Int32.Parse(SendReceive("Get ProgEraseAttempts", false)));
			}
			set
			{
				SendReceive("Set ProgEraseAttempts=" + value.ToString(), false);
			}
		}
		public int ProgAttempts
		{
			get
			{
				return(Int32.Parse(SendReceive("Get ProgAttempts", false)));
			}
			set
			{
				SendReceive("Set ProgAttempts=" + value.ToString(), false);
			}
		}
		public int UpTime
		{
			get
			{
				// Read only; the reader's reply is parsed the same way as in the other int
				// getters.
				return(Int32.Parse(SendReceive("Get UpTime", false)));
			}
		}
		public int TagType
		{
			get
			{
				return(Int32.Parse(SendReceive("Get TagType", false)));
			}
			set
			{
				SendReceive("Set TagType=" + value.ToString(), false);
			}
		}
		/// <summary>
		///  For backwards compatiblity
		/// </summary>
		public string AcqC1Cycles
		{
			// The C1 names are aliases for the unprefixed acquisition properties, whereas the G2
			// and C0 variants send their own commands.
			get
			{
				return(AcqCycles);
			}
			set
			{
				AcqCycles=value;
			}
		}
		public string AcqG2Cycles
		{
			get
			{
				return(SendReceive("Get AcqG2Cycles", false));
			}
			set
			{
				SendReceive("Set AcqG2Cycles=" + value, false);
			}
		}
		public string AcqC0Cycles
		{
			get
			{
				return(SendReceive("Get AcqC0Cycles", false));
			}
			set
			{
				SendReceive("Set AcqC0Cycles=" + value, false);
			}
		}
		public string AcqC1Count
		{
			get
			{
				// Delegates to AcqCount, so both names send "Get AcqCount" and "Set AcqCount".
				return(AcqCount);
			}
			set
			{
				AcqCount=value;
			}
		}
		public string AcqG2Count
		{
			get
			{
				return(SendReceive("Get AcqG2Count", false));
			}
			set
			{
				SendReceive("Set AcqG2Count=" + value, false);
			}
		}
		public string AcqC0Count
		{
			get
			{
				return(SendReceive("Get AcqC0Count", false));
			}
			set
			{
				SendReceive("Set AcqC0Count=" + value, false);
			}
		}
		public string AcqC1EnterWakeCount
		{
			get
			{
				return(AcqEnterWakeCount);
			}
			set
			{
				AcqEnterWakeCount=value;
			}
		}
		public string AcqC1ExitWakeCount
		{
			get
			{
				return(AcqExitWakeCount);
			}
			set
			{
				AcqExitWakeCount=value;
			}
		}
		public string AcqC1SleepCount
		{
			get
			{
				return(AcqSleepCount);
			}
			set
			{
				AcqSleepCount=value;
			}
		}
		/// <summary>
		/// G2 acquisition setting that the reader reads and writes as text.
		/// </summary>
		public string AcqG2Q
		{
			get
			{
				return(SendReceive("Get AcqG2Q", false));
			}
			set
			{
				SendReceive("Set AcqG2Q=" + value, false);
			}
		}

		#region convenience properties
		public bool IsConnected
		{
			get
			{
				// Returns the cached flag without contacting the reader, so it is only as current
				// as the subclass keeps mbConnected.
				return(mbConnected);
			}
		}

		public int SerialBaudRate
		{
			get
			{
				return miBaudRate;
			}
			set
			{
				// Only the value is stored; changing it does not affect a port that is already
				// open.
				miBaudRate = value;
			}
		}

		public virtual string SerialPort
		{
			get
			{
				return msComPort;
			}
			set
			{
				// Normalises the name so it always ends with ':'; for example, "COM3" becomes
				// "COM3:" and "COM3:" is stored unchanged. A null value throws from EndsWith.
				if (value.EndsWith(":"))
				{
					msComPort = value;
				}
				else
				{
					msComPort = value + ":";
				}
			}
		}
		#endregion convenience properties
	}
}
