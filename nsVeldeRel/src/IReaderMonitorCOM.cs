/*
 * Declares a dual COM interface for gathering reader entries. It returns them as IReaderInfo
 * arrays, offers clearing and listening calls, and has settings that switch network and serial
 * monitoring.
 */
using System.Runtime.InteropServices;

namespace nsVeldeRel
{
    [GuidAttribute("214CF0C9-BD30-4d2e-B892-354A4D5B6A4D"),
    InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IReaderMonitorCOM
    {
        /// <summary>
        /// This overload returns a string, while the serial and network variants return an int. All
        /// three deliver the entries through an out array.
        /// </summary>
        [DispId(1)]
        string GetReaderList                ( out IReaderInfo[] aReaderList);
  	    
        [DispId(2)]
        int GetReaderListOnSerial           ( out IReaderInfo[] aReaderList);
   	   
        [DispId(3)]
        int GetReaderListOnNetwork          ( out IReaderInfo[] aReaderList);
   	   
        [DispId(4)]
        void ClearAllReaders                ();
   	   
        [DispId(5)]
        void ClearNetworkReaders            ();
   	   
        [DispId(6)]
        void ClearSerialReaders             ();
   	   
        [DispId(7)]
        void StartListening                 ();

        [DispId(8)]
        void StopListening                  ();
        
        [DispId(9)]
        string CheckComPorts                ();

        /// <summary>
        /// Property DispIds start at 20, leaving 10 to 19 unused.
        /// </summary>
        [DispId(20)]
        int Port                            {get; set;}

        [DispId(21)]
        int UpdateInterval					{get; set;}

        [DispId(22)]
        bool NetworkMonitoring				{get; set;}

        [DispId(23)]
        bool ComPortsMonitoring				{get; set;}

        [DispId(24)]
        bool IsListening					{get;}
    }

}
