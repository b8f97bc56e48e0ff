using System;
using System.Runtime.InteropServices;

namespace nsVeldeRel
{
	#region COM Interfaces
	/// <summary>
	/// IPelreTixEvents Interface
	/// </summary>
	[ GuidAttribute( "A61478BA-425A-459f-AE5E-186CB0E5244C" ),
	  InterfaceTypeAttribute( ComInterfaceType.InterfaceIsIDispatch )]
	public interface IPelreTixEvents
	{
		/// <summary>
		/// Called when a string comes from the reader (but before any parsing)
		/// </summary>
		[ DispIdAttribute(1) ]
		void DataReceived(string data);

		/// <summary>
		/// Called when the command completes.
		/// </summary>
		[ DispIdAttribute(2) ]
		void MessageReceived( string data );

		/// <summary>
		/// Called when the port is succesfully connected.
		/// </summary>
		[ DispIdAttribute(3) ]
		void Connected();

		/// <summary>
		/// Called when the communications port has been disconnected.
		/// </summary>
		[ DispIdAttribute(4) ]
		void Disconnected(string data);
	}


	/// <summary>
	/// IAlienServerEvents Interface
	/// </summary>
	[ GuidAttribute( "EB43BC22-E1F0-4cf4-957C-8A4211D3EECE" ),
	  InterfaceTypeAttribute( ComInterfaceType.InterfaceIsIDispatch )]
	public interface IAlienServerEvents
	{
		/// <summary>
		/// Fires when notification event is a notification from a reader. The notification
		/// is a string containing either raw XML or text from the reader.
		/// </summary>
		[ DispIdAttribute(1) ]
		void ServerMessageReceived(string msg);
		/// <summary>
		/// Fires when a TCP/IP socket connection is established and notifications from a reader can now be accepted.
		/// </summary>
		[ DispIdAttribute(2) ]
		void ServerConnectionEstablished(string guid);

		/// <summary>
		/// Fires when a TCP/IP socket connection is terminated.
		/// </summary>
		[ DispIdAttribute(3) ]
		void ServerConnectionEnded(string guid);

		/// <summary>
		/// Fires when the server starts listening for TCP/IP notifications from readers on the server's port. Note that
		/// no notifications will actually be recieved until a socket connection is established.
		/// </summary>
		[ DispIdAttribute(4) ]
		void ServerListeningStarted();

		/// <summary>
		/// Fires when the server stops listening for TCP/IP notifications on the server's port (ie the server has been stopped).
		/// </summary>
		[ DispIdAttribute(5) ]
		void ServerListeningStopped();

		/// <summary>
		/// Fires when a socket error occurs.
		/// </summary>
		[ DispIdAttribute(6) ]
		void ServerSocketError(string  msg);
	}

	/// <summary>
	/// Provides monitoring into when readers arrive and depart on the network.
	/// Because network-based readers, unlike serial, are identified by their IP address,
	/// this event is necessary.
	/// </summary>
	[ GuidAttribute( "B2D71EA7-1ACA-4403-ABE5-265C9C664567" ),
	  InterfaceTypeAttribute( ComInterfaceType.InterfaceIsIDispatch )]
	public interface IAlienMonitoringEvents
	{
		/// <summary>
		/// Notifies code when a reader has been added to the list via the heartbeat monitoring thread.
		/// </summary>
		[ DispIdAttribute(1) ]
		void ReaderAdded(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been removed from the list by the heartbeat monitoring thread.
		/// </summary>
		[ DispIdAttribute(2) ]
		void ReaderRemoved(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader's record has been renewed (timed out) by the heartbeat monitoring thread.
		/// </summary>
		[ DispIdAttribute(3) ]
		void ReaderRenewed(IReaderInfo data);
		/// <summary>
		/// Notifies code when the list has been changed (either by adding or removing a reader from it) by the heartbeat monitoring thread.
		/// </summary>
		[ DispIdAttribute(4) ]
		void ReaderListUpdated();

		/// <summary>
		/// Notifies code when a reader has been added to the list by an application using the <code>AddSerial</code> method.
		/// </summary>
		[ DispIdAttribute(5) ]
		void ReaderAddedOnSerial(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been added to the list by an application using the <code>AddNetwork</code> method.
		/// </summary>
		[ DispIdAttribute(6) ]
		void ReaderAddedOnNetwork(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been removed from the list by an application using the <code>RemoveSerial</code> method.
		/// </summary>
		[ DispIdAttribute(7) ]
		void ReaderRemovedOnSerial(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been removed from the list by an application using the <code>RemoveNetwork</code> method.
		/// </summary>
		[ DispIdAttribute(8) ]
		void ReaderRemovedOnNetwork(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been added to the inventory list by an application using the <code>RenewSerial</code> method.
		/// </summary>
		[ DispIdAttribute(9) ]
		void ReaderRenewedOnSerial(IReaderInfo data);

		/// <summary>
		/// Notifies code when a reader has been added to the inventory list by an application using the <code>RenewNetwork</code> method.
		/// </summary>
		[ DispIdAttribute(10) ]
		void ReaderRenewedOnNetwork(IReaderInfo data);
	}

	/// <summary>
	/// IAlienServerCOM Interface
	/// </summary>
	[ GuidAttribute( "2FBCA303-40D8-4807-8479-1EA956642A3A" ),
	  InterfaceTypeAttribute( ComInterfaceType.InterfaceIsDual )]
	public interface IAlienServerCOM
	{
		/// <summary>
		/// Port (property), integer corresponding to listen port of server
		/// </summary>
		[ DispIdAttribute(10) ]
		int Port
		{
			// The DispIds 10 to 14 for properties and 1 to 5 for methods are the COM contract.
			// Script clients bind by these numbers, so they must stay the same.
			get;
			set;
		}

		/// <summary>
		/// IPAddressString (property), String containing hostname of IP address of the system to which the server should bind.
		/// </summary>
		[ DispIdAttribute(11) ]
		String IPAddressString
		{
			get;
			set;
		}

		/// <summary>
		/// IsListening (property, RO), Boolean specifying whether the server is currently listening for notifications or not.
		/// </summary>
		[ DispIdAttribute(12) ]
		bool IsListening
		{
			// This property is read-only to COM clients. It has no setter in the dual interface.
			get;
		}

		/// <summary>
		/// MaxNotifications (property), integer maximum number of notifications to store in an array. Requires
		/// <code>MaxNotifications</code> slots in memory, so number should not be excessive.
		/// </summary>
		[ DispIdAttribute(13) ]
		int MaxNotifications
		{
			get;
			set;
		}

		/// <summary>
		/// ActiveConnections (property, RO), the number of TCP/IP connections to readers the server currently has.
		/// </summary>
		[ DispIdAttribute(14) ]
		int ActiveConnectionsCount
		{
			get;
		}

		/// <summary>
		/// StartListening (method), starts the server listening for notifications on the specified port.
		/// </summary>
		[ DispIdAttribute(1) ]
		void StartListening();

		/// <summary>
		/// StopListening (method), stops the server from listening for notifications on the specified port.
		/// </summary>
		[ DispIdAttribute(2) ]
		void StopListening();

		/// <summary>
		/// ParseNotification (method), parses a string notification into a new or existing notification info class
		/// </summary>
		[ DispIdAttribute(3) ]
		int ParseNotification(string sNotification, out INotifyInfo notifyInfo);

		/// <summary>
		/// GetAllIPAddressStrings (method), gets all the IP addresses of the computer which can then be set as the
		/// <code>IPAddessString</code> member.
		/// </summary>
		[ DispIdAttribute(4) ]
		int GetAllIPAddressesStrings(out string[] allIPAddresses);

		/// <summary>
		/// Returns an array of all the notifications currently being stored.
		/// </summary>
		[ DispIdAttribute(5) ]
		int GetCurrentNotifications(out INotifyInfo[] allNotifications);
	}

	/// <summary>
	/// NotifyInfo Structure Interface
	/// </summary>
	[ GuidAttribute( "8F2CCEB8-7991-47a1-9A53-A91D32762E3C" ),
	  InterfaceTypeAttribute( ComInterfaceType.InterfaceIsDual )]
	public interface INotifyInfo
	{
		#region Interface
		/// <summary>
		/// Reader name of reader sending the notification.
		/// </summary>
		[ DispIdAttribute(1) ]
		string ReaderName
		{
			// INotifyInfo DispIds 1 to 10 are fixed for late-bound clients. Adding a member needs
			// a new number, not a reuse.
			get;
			set;
		}

		/// <summary>
		/// Reader type of reader sending the notification (ALR-8800, etc.)
		/// </summary>
		[ DispIdAttribute(2) ]
		string ReaderType
		{
			get;
			set;
		}

		/// <summary>
		/// IP address of reader sending the notification (TCP/IP only).
		/// </summary>
		[ DispIdAttribute(3) ]
		string IPAddress
		{
			get;
			set;
		}

		/// <summary>
		/// Command port of reader sending the notification.
		/// </summary>
		[ DispIdAttribute(4) ]
		string CommandPort
		{
			get;
			set;
		}

		/// <summary>
		/// Time notification was sent
		/// </summary>
		[ DispIdAttribute(5) ]
		string Time
		{
			get;
			set;
		}

		/// <summary>
		/// Reason notification was sent (usually "HEARTBEAT" or similar)
		/// </summary>
		[ DispIdAttribute(6) ]
		string Reason
		{
			get;
			set;
		}

		/// <summary>
		/// Reader's current Start trigger lines.
		/// </summary>
		[ DispIdAttribute(7) ]
		string StartTriggerLines
		{
			get;
			set;
		}

		/// <summary>
		/// Reader's current Stop trigger lines.
		/// </summary>
		[ DispIdAttribute(8) ]
		string StopTriggerLines
		{
			get;
			set;
		}

		/// <summary>
		/// Tag lines, if any, contained in the message.
		/// </summary>
		[ DispIdAttribute(9) ]
		ITagInfo[] TagList
		{
			// The array is exposed as ITagInfo[], so the elements must implement that interface
			// for COM callers.
			get;
			set;
		}

		/// <summary>
		/// MAC address of reader sending the notification (TCP/IP only).
		/// </summary>
		[ DispIdAttribute(10) ]
		string MACAddress
		{
			get;
			set;
		}
		#endregion

	}
	#endregion
}
