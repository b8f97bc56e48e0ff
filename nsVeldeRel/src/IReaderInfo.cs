/*
 * Declares a dual COM interface describing one reader entry as plain read-write properties.
 * IReaderMonitorCOM returns arrays of it, and IReaderCOM.WriteSettings accepts it.
 */
using System.Runtime.InteropServices;
namespace nsVeldeRel
{	
    [GuidAttribute("AC4E9EF0-4483-493c-AA65-9243B7AB5F73"),
    InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IReaderInfo
    {
	    /// <summary>
	    /// Typed by nsVeldeRel.ComInterface (Serial or TCPIP).
	    /// </summary>
	    [DispId(1)]
	    ComInterface InterfaceType
	    {
		    get;
		    set;
	    }
	    
	    /// <summary>
	    /// IPAddress and TelnetPort sit beside ComPort, so one entry carries fields for both
	    /// interface kinds.
	    /// </summary>
	    [DispId(2)]
	    string IPAddress
	    {
		    get;
		    set;
	    }
	    
	    [DispId(3)]
	    int TelnetPort
	    {
		    get;
		    set;
	    }
	    
	    [DispId(4)]
	    int ComPort
	    {
		    get;
		    set;
	    }

	    [DispId(5)]
	    string Name
	    {
		    get;
		    set;
	    }

	    [DispId(6)]
	    string Type
	    {
		    get;
		    set;
	    }
	    
	    /// <summary>
	    /// Both heartbeat values are ints here, whereas IReaderCOM exposes HeartbeatTime as a
	    /// string.
	    /// </summary>
	    [DispId(7)]
	    int LatestHeartbeat
	    {
		    get;
		    set;
	    }

	    [DispId(8)]
	    int HeartBeatTime
	    {
		    get;
		    set;
	    }

	    [DispId(9)]
	    string MACAddress
	    {
		    get;
		    set;
	    }
    }
}
