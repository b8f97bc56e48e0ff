/*
 * Declares the int-backed enum that picks serial or TCP/IP, and the internal callback signatures
 * for connecting, received data, disconnecting and heartbeats.
 */
using System.IO.Ports;
using System.Net.Sockets;
using nsVeldeRel;

namespace nsVeldeRel
{
	#region Common ComInterface interface by type
	/// <summary>
	/// Serial = 0, TCPIP = 1
	/// </summary>
	public enum ComInterface: int { enumSerial = 0, enumTCPIP=1};
	#endregion

	#region Delegates
	internal delegate void ConnectDelegate();
	internal delegate void DataDelegate( string data );
	internal delegate void DisconnectDelegate( string msg );
	/// <summary>
	/// Unlike the other callbacks, this one passes the sender along with the data.
	/// </summary>
	internal delegate void HeartbeatDelegate( object sender, string data );
	#endregion
}
