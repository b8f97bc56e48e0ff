/*
 * Declares the dual COM interface through which client code drives a reader object. It is made of
 * string-returning operations, a long run of mostly string-typed properties, and connection and
 * parsing routines. The interface refers to the other contracts here: WriteSettings takes an
 * IReaderInfo, and the two parse routines return arrays of ITagInfo through out parameters. There
 * is no implementation in this file, so behaviour and any required call order depend on the
 * implementing class. What callers rely on is the fixed interface GUID, the member order and the
 * DispId numbers.
 */
using System.Runtime.InteropServices;
namespace nsVeldeRel
{
    /// <summary>
    /// The GUID is the interface identity that COM clients bind to. InterfaceIsDual exposes members
    /// both through a vtable in declaration order and through IDispatch by DispId. Reordering
    /// members, inserting one mid-list, or renumbering a DispId therefore breaks clients built
    /// against the current layout.
    /// </summary>
    [GuidAttribute("EA8B5EAF-5947-45ce-ABE3-09E1760A3A44"),
    InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IReaderCOM
    {
        /// <summary>
        /// Operations use DispIds 1 to 12, and 13 to 19 are unused. All twelve return a string and
        /// have no out parameters, so every result reaches COM callers as text.
        /// </summary>
        [DispId(1)]
        string    Connect                 ();

        [DispId(2)]
        string    Disconnect              ();

        [DispId(3)]
        string    SendReceive             (string strToSend, bool bPrompt);

        [DispId(4)]
        string    Reboot                  ();

        [DispId(5)]
        string    ClearTagList            ();

        [DispId(6)]
        string    WakeTag                 ();

        [DispId(7)]
        string    SleepTag                ();

        [DispId(8)]
        string    ProgramTag              (string sID);

        [DispId(9)]
        string    VerifyTag               ();

        [DispId(10)]
        string    EraseTag                ();

        [DispId(11)]
        string    LockTag                 (string sPass);

        /// <summary>
        /// COM passes arguments by position, so swapping the two string parameters here would
        /// silently change their meaning for existing callers.
        /// </summary>
        [DispId(12)]
        string    KillTag                 (string sID, string sPass);

        /******************
        *   Properties    *
        *******************/
        [DispId(20)]
        string    ReaderName              {get; set;}

        /// <summary>
        /// Get-only properties such as this one expose no setter through IDispatch, so late-bound
        /// assignments to them fail at run time.
        /// </summary>
        [DispId(21)]
        string    ReaderType              {get;}

        [DispId(22)]
        string    ReaderVersion           {get;}

        [DispId(23)]
        string    ReaderNumber            {get; set;}

        [DispId(24)]
        string    AntennaSequence         {get; set;}

        [DispId(25)]
        string    ProgAntenna             {get; set;}


        [DispId(26)]
        string    Timer                   {get;}


        /// <summary>
        /// UpTime is one of the few int-typed members in this block; most values cross the
        /// interface as strings whatever they hold.
        /// </summary>
        [DispId(27)]
        int       UpTime                  {get;}

        [DispId(28)]
        string    DateTime                {get; set;}

        [DispId(29)]
        string    PersistTime             {get; set;}


        [DispId(30)]
        string    TagListAntennaCombine   {get; set;}

        [DispId(31)]
        string    AcquireMode             {get; set;}

        [DispId(32)]
        string    TagList                 {get;}

        [DispId(33)]
        string    TagListFormat           {get; set;}

        [DispId(34)]
        string    AcqCycles               {get; set;}

        [DispId(35)]
        string    AcqCount                {get; set;}

        [DispId(36)]
        string    AcqEnterWakeCount       {get; set;}

        [DispId(37)]
        string    AcqExitWakeCount        {get; set;}

        [DispId(38)]
        string    AcqSleepCount           {get; set;}

        [DispId(39)]
        string    AcqC1Cycles             {get; set;}

        [DispId(40)]
        string    AcqG2Cycles             {get; set;}

        [DispId(41)]
        string    AcqC0Cycles             {get; set;}

        [DispId(42)]
        string    AcqC1Count              {get; set;}

        [DispId(43)]
        string    AcqG2Count              {get; set;}

        [DispId(44)]
        string    AcqC0Count              {get; set;}

        [DispId(45)]
        string    AcqC1EnterWakeCount     {get; set;}

        [DispId(46)]
        string    AcqC1ExitWakeCount      {get; set;}

        [DispId(47)]
        string    AcqC1SleepCount         {get; set;}

        [DispId(48)]
        string    AcqG2Q                  {get; set;}

        [DispId(49)]
        string    Mask                    {get; set;}
        

        /// <summary>
        /// DispIds 50 to 53 are int properties, unlike the string Acq* block before them.
        /// </summary>
        [DispId(50)]
        int       ProgReadAttempts        {get; set;}

        [DispId(51)]
        int       ProgEraseAttempts       {get; set;}

        [DispId(52)]
        int       ProgAttempts            {get; set;}

        [DispId(53)]
        int       MaxAntenna              {get;}

        [DispId(54)]
        int       TagType                 {get;set;}

	    /// <summary>
	    /// Numbering jumps from 54 to 100, leaving 55 to 99 free.
	    /// </summary>
	    [DispId(100)]
	    bool	  IsConnected			  {get;}

	    [DispId(101)]
	    int		  SerialBaudRate  		  {get;set;}
   	
	    [DispId(102)]
	    string	  SerialPort			  {get;set;}
   	

        #region COM ONLY ROUTINES
        /// <summary>
        /// This region uses DispIds 103 to 127, with gaps at 107 to 109 and 117 to 119.
        /// </summary>
        [DispId(103)]
        void    InitOnCom               (int portnum);

        [DispId(104)]
        void    InitOnNetwork           (string ipaddress, int iport);

        [DispId(105)]
        void    Send                    (string data, bool rawsend);

        [DispId(106)]
        bool    Login                   (string username, string password);

        [DispId(110)]
        void    OpenCOMport             (string com);

        [DispId(111)]
        void    ConnectAndLogin         (string ipaddress, int iport, string username, string password);

        [DispId(112)]
        string  ClearCommBuffer         ();

        [DispId(113)]
        string  SaveSettings            ();

        /// <summary>
        /// The parameter is the IReaderInfo interface, so any object implementing it can be passed.
        /// ReaderSettings (DispId 210), by contrast, exposes the concrete ReaderInfo class.
        /// </summary>
        [DispId(114)]
        void    WriteSettings           (IReaderInfo readerInfo);

        [DispId(115)]
        void    StartListen             ();

        [DispId(116)]
        void    StopListen              ();


        [DispId(120)]
        string  Help                    ();

        [DispId(121)]
        string  FactorySettings         ();

        [DispId(122)]
        string  Ping                    (string saddress);
   	   
	    /// <summary>
	    /// The bool return and the out array are separate channels. The array is marshalled as a
	    /// SAFEARRAY of interface pointers by default.
	    /// </summary>
	    [DispId(123)]
	    bool ParseTagList 				(string sTagList, out ITagInfo[] oTagList);
   	   
	    /// <summary>
	    /// Here the bool flag comes after the out array, so the parameter order differs from
	    /// ParseTagList.
	    /// </summary>
	    [DispId(124)]
	    bool ParseXMLTagList 			(string data, out ITagInfo[] aTagList, bool bAppendList);
   	   
	    [DispId(125)]
	    string AutoModeTriggerNow 		();
  	   
	    [DispId(126)]
	    void AutoModeReset 				();
   	   
	    [DispId(127)]
	    void NotifyNow 					();

        #endregion

        /****************************
        * Additional Properties     *
        *****************************/

	    [DispId(130)]
	    string 		Function 			{get; set;}

	    /// <summary>
	    /// Info is get-only, while most neighbours in this block are read-write.
	    /// </summary>
	    [DispId(131)]
	    string 		Info 				{get;}

	    [DispId(132)]
	    string 		UserName 			{get; set;}

	    [DispId(133)]
	    string 		Password 			{get; set;}

	    [DispId(134)]
	    string 		Antenna 			{get; set;}

	    [DispId(135)]
	    string 		DHCP 				{get; set;}

	    [DispId(136)]
	    string 		IPAddress 			{get; set;}

	    [DispId(137)]
	    string 		Gateway 			{get; set;}

	    [DispId(138)]
	    string 		Netmask 			{get; set;}

	    [DispId(139)]
	    string 		DNS 				{get; set;}

	    /// <summary>
	    /// MACAddress is get-only here but settable on IReaderInfo.
	    /// </summary>
	    [DispId(140)]
	    string 		MACAddress 			{get;}

	    [DispId(141)]
	    string 		NetworkTimeout 		{get; set;}

	    [DispId(142)]
	    string 		CommandPort 		{get; set;}

	    [DispId(143)]
	    string 		UpgradeIPAddress 	{get; set;}

	    /// <summary>
	    /// UpgradePort is an int, while CommandPort and HeartbeatPort are strings.
	    /// </summary>
	    [DispId(144)]
	    int    		UpgradePort 		{get; set;}

	    [DispId(145)]
	    string 		NetworkUpgrade 		{get; set;}

	    [DispId(146)]
	    string 		HeartbeatPort 		{get; set;}

	    [DispId(147)]
	    string 		HeartbeatTime 		{get; set;}

	    [DispId(148)]
	    string 		HeartbeatAddress 	{get; set;}

	    [DispId(149)]
	    string 		TimeServer 			{get; set;}

	    [DispId(150)]
	    string 		TimeZone 			{get; set;}

	    [DispId(151)]
	    string 		ExternalOutput 		{get; set;}

	    [DispId(152)]
	    string 		ExternalInput 		{get;}

	    /// <summary>
	    /// InitExternalOutput is int-typed, unlike the other external input and output members.
	    /// </summary>
	    [DispId(153)]
	    int    		InitExternalOutput 	{get; set;}

	    [DispId(154)]
	    string 		InvertExternalInput {get; set;}

	    [DispId(155)]
	    string 		InvertExternalOutput{get; set;}

	    [DispId(160)]
	    string 		TagListCustomFormat {get; set;}

	    [DispId(161)]
	    string 		AutoMode 			{get; set;}

	    [DispId(162)]
	    string 		AutoWaitOutput 		{get; set;}

	    [DispId(163)]
	    string 		AutoStartTrigger 	{get; set;}

	    [DispId(164)]
	    string 		AutoWorkOutput 		{get; set;}

	    [DispId(165)]
	    string 		AutoAction 			{get; set;}

	    [DispId(166)]
	    string 		AutoStopTrigger 	{get; set;}

	    [DispId(167)]
	    string 		AutoStopTimer 		{get; set;}

	    [DispId(168)]
	    string 		AutoTruePause 		{get; set;}

	    [DispId(169)]
	    string 		AutoTrueOutput 		{get; set;}

	    [DispId(170)]
	    string 		AutoFalsePause 		{get; set;}

	    [DispId(171)]
	    string 		AutoFalseOutput 	{get; set;}

	    /// <summary>
	    /// AutoModeStatus is the only get-only member of the Auto group.
	    /// </summary>
	    [DispId(172)]
	    string 		AutoModeStatus 		{get;}

	    [DispId(180)]
	    string 		NotifyMode 			{get; set;}

	    [DispId(181)]
	    string 		NotifyFormat 		{get; set;}

	    [DispId(182)]
	    string 		NotifyTime 			{get; set;}

	    [DispId(183)]
	    string 		NotifyHeader 		{get; set;}

	    [DispId(184)]
	    string 		NotifyAddress 		{get; set;}

	    [DispId(185)]
	    string 		NotifyTrigger 		{get; set;}

	    [DispId(186)]
	    string 		NotifyKeepAliveTime {get; set;}

	    /// <summary>
	    /// NotifyRetryCount and NotifyRetryPause are the only int members in the Notify group.
	    /// </summary>
	    [DispId(187)]
	    int    		NotifyRetryCount 	{get; set;}

	    [DispId(188)]
	    int    		NotifyRetryPause 	{get; set;}

	    [DispId(189)]
	    string 		MailServer 			{get; set;}
   	
	    [DispId(190)]
	    string 		MailFrom 			{get; set;}


	    /// <summary>
	    /// DispIds 191 to 194 are unused.
	    /// </summary>
	    [DispId(195)]
	    string 		ProgramPassCode 	{get; set;}

	    [DispId(196)]
	    string 		ProgramID 			{get; set;}

	    [DispId(197)]
	    string 		ProgIncrementOnFail {get; set;}

	    [DispId(198)]
	    int    		ProgSuccessFormat 	{get; set;}

	    [DispId(199)]
	    int    		HeartbeatCount 		{get; set;}
   	   
	    /// <summary>
	    /// The concrete ReaderInfo type differs from the IReaderInfo interface that WriteSettings
	    /// accepts.
	    /// </summary>
	    [DispId(210)]
	    ReaderInfo ReaderSettings
	    {
		    get;set;
	    }

	    /// <summary>
	    /// IsListening has no setter. DispIds 212 and 214 are skipped around it.
	    /// </summary>
	    [DispId(211)]
	    bool IsListening			{get;}

	    [DispId(213)]
	    bool ReaderStateMonitoring
	    {
		    get;set;
	    }
	    
	    [DispId(215)]
	    int TimeWaitWhenBusy
	    {
		    get;set;
	    }
	    
	    [DispId(216)]
	    int RetriesWhenBusy
	    {
		    get;set;
	    }

	    /// <summary>
	    /// DispIds 217 to 219 are unused.
	    /// </summary>
	    [DispId(220)]
	    int ComTimeOutInterval
	    {
		    get;set;
	    }
	    [DispId(221)]
	    int ConnectionTime
	    {
		    get;set;
	    }

	    /// <summary>
	    /// DispId 222 is the highest in use. A new member needs an id not already taken, because
	    /// two members sharing a DispId collide in dispatch lookups.
	    /// </summary>
	    [DispId(222)]
	    bool ForceUpdates
	    {
		    get;set;
	    }

    }
}
