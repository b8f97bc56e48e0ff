/*
 * Declares the protocol enum and the dual COM interface for one tag record, which IReaderCOM's
 * parse routines return as arrays.
 */
using System.Runtime.InteropServices;

namespace nsVeldeRel
{
	/// <summary>
	/// The values carry implicit ordinals 0, 1 and 2, which COM sees as integers, so reordering
	/// them changes what stored or passed values mean.
	/// </summary>
	public enum RFIDProtocol
	{
		enumEPCglobalC0,
		enumEPCglobalC1,
		enumEPCglobalG2
	};
	
    [GuidAttribute("89EE55ED-FA81-48c5-9D2D-01882EA5E61A"),
    InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ITagInfo
    {
        [DispId(1)]
		string TagID
		{
			get;set;
		}
	
		[DispId(2)]
		string TagCRC
		{
			get;set;
		}
	
		[DispId(3)]
		string DiscoveryTime
		{
			get;set;
		}
	
		[DispId(4)]
		string LastSeenTime
		{
			get;set;
		}
	
		[DispId(5)]
		int Antenna
		{
			get;set;
		}
	
		[DispId(6)]
		int ReadCount
		{
			get;set;
		}
	
		[DispId(7)]
		int RxAntenna
		{
			get;set;
		}
	
		[DispId(8)]
		int TxAntenna
		{
			get;set;
		}
	
		/// <summary>
		/// The Protocol member is exposed through the RFIDProtocol enum.
		/// </summary>
		[DispId(9)]
		RFIDProtocol Protocol
		{
			get;set;
		}
	
		[DispId(10)]
		string TagData
		{
			get;set;
		}


   }
}
