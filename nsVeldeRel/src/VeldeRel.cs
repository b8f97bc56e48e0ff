using System;
using System.Text;
using System.IO.Ports;
using System.Threading;
using System.Net.Sockets;
using System.Timers;
using System.Runtime.InteropServices;
using System.Net;
using System.Collections;

namespace nsVeldeRel
{
    //
    // State object for reading client data and transaction ID. 
    internal class StateObject
    {
        internal const int BUFFER_SIZE = 32767;			// Size of receive buffer. 
        internal byte[]	buffer = new byte[StateObject.BUFFER_SIZE];	// Receive buffer.
        internal  System.Text.StringBuilder	sb				= new System.Text.StringBuilder();	// Received data string.
        internal  System.Net.Sockets.Socket workSocket		= null;			// Client socket.
        internal int length = 0;
        internal string	id = "";
        internal string msg = "";
        internal DateTime lastConnectionTime = new DateTime();
        
        internal void getNewBuffer()
        {
            buffer = new byte[BUFFER_SIZE];
        }
    }

    //
    // Base class for worker thread classes.
    internal class WorkerThread:IDisposable
    {
        private DisconnectDelegate mDisconnected;
        private MessageDelegate mMessageReceived;
        private DataDelegate mDataReceived;

        internal event DisconnectDelegate Disconnected
        {
            add {mDisconnected += value;}
            remove {mDisconnected -= value;}
        }
        
        internal event MessageDelegate MessageReceived
        {
            add {mMessageReceived += value;}
            remove {mMessageReceived -= value;}
        }

        internal event DataDelegate DataReceived
        {
            add {mDataReceived += value;}
            remove {mDataReceived -= value;}
        }

        protected   Thread              m_ThreadObj;                        // The thread object
        protected   Socket              m_Sock;                             // The socket used to connect to the reader
        protected   volatile bool       mb_EndLoop;                         // Flag to break out of thread processing loop     
        private     CHiPerfTimer        mQPC = new CHiPerfTimer();          // Used for timing the thread

        protected   string              ms_Message = "";                    // Messages from the reader start with "Alien", these go in a message buffer, sometimes.
        protected   string              ms_Data = "";                       // Everything coming from the reader is buffered in this string, sometimes.
        protected   volatile bool           mb_AsyncRead = false;           // true if the command was executed in async mode.
        protected   StringBuilder       m_sbMissed = new StringBuilder();   // The buffer where any missed message data, strange event for sure...
        protected   bool                mb_Connected = true;                // Connection flag
        protected   byte                mby_Terminator = (byte)0;           // The current message terminator character,NULL default
        protected   string              msTerminator = "\0";                // The current message terminator character string
        public      ManualResetEvent    m_AsyncDone = new ManualResetEvent(false);  // Used to signal the thread to pause
        //
        private         volatile bool               mbQuitOnFailure = false;            // If the reader gets unplugged, or otherwise loses connection, end the thread.
        protected       Mutex               m_EndLoopMutex;                     // To protect the loop ending variable
        private         System.Timers.Timer mTimer;                             // The toast messages timer
        private         Queue               mDataQ = new Queue();               // The data sent to the app
        private         Queue               mMessagesQ = new Queue();           // Toast messages
        private         int                 miUpdateInterval = 1000;            // Timer interval
        private         volatile bool       mbInsideElapsed = false;            // Re-entrancy flag

        internal bool EndLoop
        {
            get
            {
                if(m_ThreadObj == null)
                    return true;

                return mb_EndLoop;
            }
            set
            {
                if(m_ThreadObj != null)
                {
                    // The delivery timer runs only while the loop is active. Ending the loop
                    // therefore also stops queued data from being delivered.
                    mTimer.Enabled = !value;
                    m_EndLoopMutex.WaitOne();
                    mb_EndLoop = value;
                    m_EndLoopMutex.ReleaseMutex();
                }
            }
        }
        internal Thread ThreadObj
        {
            get
            {
                if(m_ThreadObj != null)
                    return m_ThreadObj;
                return null;
            }
        }

        /// <summary>
        /// Gets a new string from the queue and removes it
        /// </summary>
        internal string CleanUpText
        {
            get
            {
                string sz = "";
                int len = 0;
                lock (m_sbMissed)
                {
                    // The text is read and cleared under the same lock the receive callback uses,
                    // so no data arrives between the read and the removal.
                    len = m_sbMissed.Length;
                    if (len > 0)
                    {
                        sz = m_sbMissed.ToString();
                        m_sbMissed.Remove(0, len);
                    }
                }
                return sz;
            }
        }

        internal bool Connected
        {
            get
            {
                return mb_Connected;
            }
            set
            {
                mb_Connected = value;
            }
        }
        internal bool AsyncRead
        {
            get
            {
                return mb_AsyncRead;
            }
            set
            {
                mb_AsyncRead = value;
            }
        }
        internal Socket SockObj
        {
            get
            {
                return m_Sock;
            }
            set
            {
                m_Sock = value;
            }
        }
        internal byte MessageTerminator
        {
            get
            {
                return mby_Terminator;
            }
            set
            {
                mby_Terminator = value;
                msTerminator = ((char)value).ToString();
            }
        }
        internal int UpdateInterval
        {
            get
            {
                return miUpdateInterval;
            }
            set
            {
                miUpdateInterval = value;
                mTimer.Interval = value;
            }
        }
        internal bool QuitOnFailure
        {
            get { return mbQuitOnFailure; }
            set { mbQuitOnFailure = value; }
        }

        //
        // Constructor
        public WorkerThread()
        {
            mb_AsyncRead = false;
            mb_Connected = true;
            mb_EndLoop = false;
            m_ThreadObj = null;
            m_EndLoopMutex = new Mutex();
            // UpdateInterval sets this timer's interval again when it changes.
            mTimer = new System.Timers.Timer(miUpdateInterval);
            mTimer.Elapsed += new ElapsedEventHandler(mTimer_Elapsed);
            mTimer.AutoReset = true;
            // The timer starts in the constructor, before Run is called, so delivery ticks happen
            // even before any receive.
            mTimer.Start();
        }

        //
        // Destructor, Incase you forget to kill the thread.
        ~WorkerThread()
        {
            // Kill only acts when a thread has run, and it swallows exceptions, so this finalizer
            // never throws.
            Kill();
        }


        public void Dispose()
        {
            Kill();
            mTimer.Close();
        }

        /// <summary>
        /// Empty the queue periodically, this is what really when off when a new tag event occurs.
        /// The queues contain all the events since the last time the timer fired. 
        /// It also sends the data to the app.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // This is a re-entrancy guard. System.Timers raises Elapsed on pool threads, so a slow
            // handler could otherwise overlap the next tick.
            if (mbInsideElapsed)
                return;
            mbInsideElapsed = true;
            if (mTimer != null)
            {
                // The timer is stopped while queued data is delivered, so the next interval starts
                // only after the handlers return.
                mTimer.Stop();
                // All data chunks since the last tick are joined into a single DataReceived call.
                // Messages are delivered one call each, in the order they were received.
                StringBuilder sb = new StringBuilder();
                ArrayList al;
                lock (mDataQ.SyncRoot)
                {
                    while (mDataQ.Count > 0)
                    {
                        sb.Append((string)mDataQ.Dequeue());
                    }
                }
                if (sb.Length > 0)
                    if (mDataReceived != null)
                        mDataReceived(sb.ToString());


                // Messages are copied out under the lock and handlers are called outside it, so a
                // slow handler does not block the receive callback from enqueuing.
                al = new ArrayList();
                lock (mMessagesQ.SyncRoot)
                {
                    while (mMessagesQ.Count > 0)
                    {
                        al.Add((string)mMessagesQ.Dequeue());
                    }
                }
                for (int i = 0; i < al.Count; i++)
                {
                    if (mMessageReceived != null)
                        mMessageReceived((string)al[i]);
                }

                // A Kill during this tick has ended the loop: the timer stays stopped.
                if (!mb_EndLoop)
                    mTimer.Start();
            }
            mbInsideElapsed = false;
        }

        //
        // Stop the thread workers loop and shut down the thread.
        internal void Kill()
        {
            try
            {
                if (m_ThreadObj != null)
                {
                    // EndLoop is set first and then the event is set. When Run wakes up it sees
                    // the flag and leaves the loop.
                    EndLoop = true;
                    m_AsyncDone.Set();
                    // This short pause gives the worker a chance to leave its loop. Kill does not
                    // wait for the thread to finish.
                    Thread.Sleep(10);
                }
            }
            catch (Exception) { }
        }

        //
        // This is the threads work loop. 
        // Any socket communications are initiated in this loop
        internal void Run()
        {
            try
            {
                ms_Message = "";
                ms_Data = "";
                // m_ThreadObj stays null until Run starts. Until then EndLoop reads as true, and
                // setting it has no effect.
                m_ThreadObj = Thread.CurrentThread;		// Get the thread object

                while (!EndLoop)	// End Loop will be true when RFID loses connection with the client.
                {
                    if (!Connected)
                    {
                        if (mDisconnected != null)
                            mDisconnected("Reader Disconnected");
                        EndLoop = true;
                    }
                    else		// Start the async receive from the RFID client.
                    {
                        StateObject so = new StateObject();
                        // Reset must happen before BeginReceive. The callback can complete and Set
                        // the event before WaitOne is reached, and a Reset after that point would
                        // lose the signal.
                        m_AsyncDone.Reset();
                        so.workSocket = m_Sock;
                        m_Sock.BeginReceive(so.buffer, 0, StateObject.BUFFER_SIZE, 0, new AsyncCallback(ReceiveCallback), so);
                        // Run starts only one receive chain at a time. Each callback starts the
                        // next receive itself, so this wait lasts until the chain ends or fails.
                        m_AsyncDone.WaitOne(); // pause until the callback is finished
                    }
                }
            }
            catch (Exception) { }
            // Any exception ends the loop silently. Callers learn of it only through the flags.
            mb_AsyncRead = false;
        }

        //
        // Receives the reply. 
        // If the reader says "Bye!", stop async reads, else start another async read from the socket
        private void ReceiveCallback(IAsyncResult ar)
        {
            int fromPos = 0;
            int startPos = -1;
            string sb = "";
            Socket sk = null;
            try
            {
                StateObject state = (StateObject)ar.AsyncState;
                sk = state.workSocket;

                string strContent;
                int bytesRead = sk.EndReceive(ar);
                if (bytesRead > 0)
                {
                    strContent = System.Text.Encoding.ASCII.GetString(state.buffer, 0, bytesRead);	// Got some data
                    // When no command is running in async mode, received text counts as missed
                    // output. It is kept in m_sbMissed and can be collected through CleanUpText.
                    if (!AsyncRead)		// capture missed messages
                    {
                        bool bFoundCloseConnection = false; // Flag for closing connection
                        lock (m_sbMissed)
                        {
                            m_sbMissed.Append(strContent);
                            sb = m_sbMissed.ToString();
                            // The whole accumulated text is searched, so a "...Bye!" split across
                            // two receives is still found.
                            if (sb.IndexOf("...Bye!") != -1)
                                bFoundCloseConnection = true;
                            else if (m_sbMissed.Length > 4000)
                                m_sbMissed.Remove(0, 2500);
                        }

                        if (bFoundCloseConnection)
                        {
                            EndLoop = true;
                            m_AsyncDone.Set();
                            mb_AsyncRead = false;
                            Connected = false;
                            // Unlike the async branch, this call does not check for null, so it
                            // throws if nobody subscribed. The catch below then sets m_AsyncDone.
                            this.mDisconnected(sb);
                            return;
                        }
                    }
                    else
                    {
                        state.sb.Append(strContent);
                        state.length += bytesRead;
                        sb = state.sb.ToString();
                        // Any "Bye!" anywhere in the unsplit text ends the connection. Messages
                        // received before it in this buffer are not queued.
                        if (sb.IndexOf("Bye!") >= 0)
                        {
                            EndLoop = true;
                            m_AsyncDone.Set();
                            mb_AsyncRead = false;
                            Connected = false;
                            if (mDisconnected != null)
                                mDisconnected(sb);
                            return;
                        }
                        else
                        {
                            // get the messages
                            //

                            string s2;
                            fromPos = 0;
                            startPos = -1;
                            // Scan only the first state.length characters, which is everything
                            // received and not yet split into messages. Each terminator ends one
                            // message, and the terminator is kept in the message text.
                            startPos = sb.IndexOf(msTerminator, fromPos, state.length - fromPos, StringComparison.Ordinal);
                            while (startPos != -1)
                            {
                                // The substring includes the terminator character. A piece of
                                // length one is a bare terminator, for example from two
                                // terminators in a row, and is not queued.
                                s2 = sb.Substring(fromPos, startPos - fromPos + 1);
                                if (s2.Length > 1)
                                {
                                    lock (mMessagesQ.SyncRoot)
                                    {
                                        mMessagesQ.Enqueue(s2);
                                    }
                                }
                                fromPos = startPos + 1;
                                // Stop once the whole buffer has been split. Otherwise IndexOf
                                // would be called with a start index equal to the length.
                                if (fromPos >= state.length)
                                    break;
                                else
                                    startPos = sb.IndexOf(msTerminator, fromPos, state.length - fromPos, StringComparison.Ordinal);
                            }

                            // The raw chunk always goes to the data queue, even when no terminator
                            // was found, so data delivery does not wait for a complete message.
                            lock (this.mDataQ.SyncRoot)
                            {
                                mDataQ.Enqueue(strContent);
                            }

                            // remove the messages
                            //
                            if (fromPos > 0)
                            {
                                state.sb.Remove(0, fromPos);

                                // state.length has to shrink by the same amount, because the scan
                                // above uses it as the bound into state.sb.
                                state.length -= fromPos;
                            }
                        }

                    }
                }
                else
                {
                    // Zero bytes from EndReceive means the peer closed the socket. The loop only
                    // ends here when QuitOnFailure is set. Otherwise no receive is started again on
                    // the closed socket, and Run waits until Kill ends it.
                    if (mbQuitOnFailure)
                    {
                        if (Connected)
                        {
                            EndLoop = true;
                            mDisconnected("Socket disconnected!");
                        }
                        // Setting the event releases Run, which is waiting on m_AsyncDone.
                        m_AsyncDone.Set();
                        return;
                    }
                    return;
                }
                //
                // this gets re-entered if no termination characters are found.
                state.getNewBuffer();
                sk.BeginReceive(state.buffer, 0, StateObject.BUFFER_SIZE, 0, new AsyncCallback(ReceiveCallback), state);
            }
            catch (Exception)
            {
                // Any failure ends this chain of receives. Run wakes up and, unless EndLoop is
                // set, starts a new receive with a fresh StateObject, so partially split text is
                // lost.
                m_AsyncDone.Set();
            }
        }

    }

    /// <summary>
    /// High Precision Timer
    /// Enables Start(); Stop() and Duration()
    /// </summary>
    internal class CHiPerfTimer
    {
        // Stopwatch reads the same high-resolution counter as kernel32's QueryPerformance* calls,
        // on every platform.
        private static bool QueryPerformanceCounter(out long lpPerformanceCount)
        {
            lpPerformanceCount = System.Diagnostics.Stopwatch.GetTimestamp();
            return true;
        }

        private static bool QueryPerformanceFrequency(out long lpFrequency)
        {
            lpFrequency = System.Diagnostics.Stopwatch.Frequency;
            return true;
        }

        private long startTime, stopTime;
        private long freq;

        // Constructor
        internal CHiPerfTimer()
        {
            startTime = 0;
            stopTime = 0;

            if (QueryPerformanceFrequency(out freq) == false)
            {
                // high-performance counter not supported
                freq = 0;
            }
        }

        // Start the timer
        internal void Start()
        {
            // Yielding before taking the start reading keeps a pending context switch from landing
            // inside the timed span.
            Thread.Sleep(0);  // let waiting threads do their work
            if (freq != 0)
                QueryPerformanceCounter(out startTime);
            else
                startTime = DateTime.Now.Ticks; // use ticks instead

        }

        // Stop the timer
        internal void Stop()
        {
            if (freq != 0)
                QueryPerformanceCounter(out stopTime);
            else
                stopTime = DateTime.Now.Ticks; // use ticks instead
        }

        // Returns the duration of the timer (in milliseconds)
        internal double Duration()
        {
            if (freq != 0)		// counting as seconds
                return (double)(stopTime - startTime) / (double)freq * 1000.0;
            else				// counting in ticks
                return (double)(stopTime - startTime) / 10000.0;
        }
    }

    // used locally as key for hashtable
    internal class cTagKey
    {	// key for antenna merging
        internal readonly string msId;
        internal int miAntenna;
        internal readonly DateTime mDateTime;

        // key if antennas are combined
        internal cTagKey(string id, int antenna, DateTime dateTime)
        {
            msId = id;
            miAntenna = antenna;
            mDateTime = dateTime;
        }

        // key for duplicate elimination only
        internal cTagKey(string id, DateTime dateTime)
        {
            msId = id;
            mDateTime = dateTime;
        }

    }

    internal class CAccumulatedTagList
    {
        /// <summary>
        /// The lock is static, so all instances share it, even though each instance has its own
        /// table.
        /// </summary>
        private static readonly object mPadLock = new object();
        private int miBufferLimit = 1000;		// maximum number of unique tags to allow
        private int miDuplicateEliminationTime = 1000;		// Make this an app parameter
        private bool mbAntennaCombine = true;		// Combine the counts across antennas

        private Hashtable mhtTags = new Hashtable(1000);

        internal bool AddOneTag(TagInfo tag)
        {
            bool bAddTag = true;
            bool bCanAdd = false;
            cTagKey key;
            // LastSeenTime must be a parseable date string. DateTime.Parse throws on anything
            // else, before the lock is taken.
            DateTime dt = DateTime.Parse(tag.LastSeenTime);
            lock (mPadLock)
            {
                // With antennas combined, the tag ID alone identifies a duplicate. Otherwise the
                // ID and the antenna together identify it.
                if (mbAntennaCombine)
                {
                    key = new cTagKey(tag.TagID, dt);

                    // check dup
                    foreach (cTagKey k in mhtTags.Keys)
                    {
                        if (k.msId == key.msId)
                        {
                            // join antennas!
                            TimeSpan ts = dt.Subtract(k.mDateTime);

                            // The time is measured from the first stored sighting, since mDateTime
                            // is never updated. With a 1000 ms window, reads at 0, 600 and 1100 ms
                            // count 0 and 600 together and start a new entry at 1100.
                            if (ts.TotalMilliseconds > miDuplicateEliminationTime)
                            {
                                // An entry outside the window is kept; a later entry for the same
                                // ID may still be inside it, else a new entry is added.
                                bAddTag = true;
                                continue;
                            }
                            else
                            {
                                // increment count only
                                bAddTag = false;
                                ((TagInfo)mhtTags[k]).LastSeenTime = tag.LastSeenTime;
                                ((TagInfo)mhtTags[k]).ReadCount += tag.ReadCount;
                                break;
                            }
                        }
                    }
                }
                else // antenna combine false
                {
                    key = new cTagKey(tag.TagID, tag.Antenna, dt);

                    // check dup
                    foreach (cTagKey k in mhtTags.Keys)
                    {
                        if (k.msId == key.msId && k.miAntenna == key.miAntenna)
                        {
                            // Join antennas if not max
                            TimeSpan ts = dt.Subtract(k.mDateTime);
                            if (ts.TotalMilliseconds > miDuplicateEliminationTime)
                            {
                                bAddTag = true;
                                continue;
                            }
                            else // increment count only
                            {
                                bAddTag = false;
                                ((TagInfo)mhtTags[k]).LastSeenTime = tag.LastSeenTime;
                                ((TagInfo)mhtTags[k]).ReadCount += tag.ReadCount;
                                break;
                            }
                        }
                    }
                }

                // A merged duplicate always counts as accepted, even when the list is full.
                if (!bAddTag)
                    bCanAdd = true;
                else
                {
                    // New entries are refused once the count reaches miBufferLimit. Nothing is
                    // evicted, so with the default of 1000, the 1001st distinct entry returns
                    // false.
                    if (miBufferLimit > mhtTags.Count)
                    {
                        bCanAdd = true;
                        mhtTags.Add(key, tag);
                    }
                    else
                        bCanAdd = false;
                }
            }

            return bCanAdd;
        }

        /// <summary>
        /// Returns how many tags were accepted, counting both new entries and merged duplicates. A
        /// null list returns 0.
        /// </summary>
        internal int AddTags(TagInfo[] tagList)	// return the number of tags there was space for
        {
            if (tagList == null)
                return 0;
            int iNew = 0;
            for (int i = 0; i < tagList.Length; i++)
            {
                if (AddOneTag(tagList[i]))
                    iNew++;
            }
            return iNew;
        }

        internal TagInfo[] GetTagsArray()
        {
            TagInfo[] tia = null;
            int i = 0;
            lock (mPadLock)
            {
                tia = new TagInfo[mhtTags.Count];
                foreach (cTagKey k in mhtTags.Keys)
                {
                    // Copies are returned, so callers cannot change the stored counts. Order
                    // follows the Hashtable and is not guaranteed.
                    tia[i] = new TagInfo((TagInfo)mhtTags[k]);
                    ++i;
                }
            }
            return tia;
        }

        internal void Clear()
        {
            lock (mPadLock)
            {
                mhtTags.Clear();
            }
        }

        internal int BufferLimit
        {
            get
            {
                int i = 0;
                lock (mPadLock)
                {
                    i = miBufferLimit;
                }
                return i;
            }
            set
            {
                lock (mPadLock)
                {
                    miBufferLimit = value;
                }
            }
        }

        internal int DuplicateEliminationTime
        {
            get
            {
                int i = 0;
                lock (mPadLock)
                {
                    i = miDuplicateEliminationTime;
                }
                return i;
            }
            set
            {
                lock (mPadLock)
                {
                    miDuplicateEliminationTime = value;
                }
            }
        }

        internal bool AntennaCombine
        {
            get
            {
                bool b = false;
                lock (mPadLock)
                {
                    b = mbAntennaCombine;
                }
                return b;
            }
            set
            {
                lock (mPadLock)
                {
                    mbAntennaCombine = value;
                }
            }
        }

        internal System.Collections.Hashtable TagList
        {
            get
            {
                Hashtable ht;
                lock (mPadLock)
                {
                    // This returns the live table itself, not a copy. Code that uses it afterwards
                    // is outside mPadLock.
                    ht = mhtTags;
                }
                return ht;
            }
            set
            {
                lock (mPadLock)
                {
                    mhtTags = value;
                }
            }
        }
    }

    /// <summary>
    /// Summary description for NotifyInfo.
    /// </summary>
    //
    // Implementation of the NotifyInfo COM object. This is mostly user configured data bundled for communication.
    [GuidAttribute("D338F9AB-87D1-4e4f-ABC9-8112BA7BBCB3")]
    [ClassInterface(ClassInterfaceType.None)]
    public class NotifyInfo : INotifyInfo
    {
        internal string mReaderName;
        internal string mReaderType;
        internal string mIPAddress;
        internal string mCommandPort;
        internal string mTime;
        internal string mReason;
        internal string mStartTriggerLines=null;
        internal string mStopTriggerLines=null;
        internal string mMACAddress;
        internal TagInfo[] mTagList;

        internal string BuildMessage(string format)
        {
            return "";
        }

        public NotifyInfo() { }

        public NotifyInfo(NotifyInfo ni)
        {
            mReaderName = ni.ReaderName;
            mReaderType = ni.ReaderType;
            mIPAddress = ni.IPAddress;
            mCommandPort = ni.CommandPort;
            mTime = ni.Time;
            mReason = ni.Reason;
            mStartTriggerLines = ni.StartTriggerLines;
            mStopTriggerLines = ni.StopTriggerLines;
            if (ni.TagList != null)
            {
                int iLen = ni.TagList.Length;
                mTagList = new TagInfo[iLen];
                for (int i = 0; i < iLen; i++)
                {
                    // Only the array is new. The TagInfo objects inside are shared with the
                    // source.
                    mTagList[i] = (TagInfo)ni.TagList[i];
                }
            }
            mMACAddress = ni.MACAddress;
        }
        public string ReaderName
        {
            get { return mReaderName; }
            set { mReaderName = value; }
        }
        public string ReaderType
        {
            get { return mReaderType; }
            set { mReaderType = value; }
        }
        public string IPAddress
        {
            get { return mIPAddress; }
            set { mIPAddress = value; }
        }
        public string CommandPort
        {
            get { return mCommandPort; }
            set { mCommandPort = value; }
        }
        public string Time
        {
            get { return mTime; }
            set { mTime = value; }
        }
        public string Reason
        {
            get { return mReason; }
            set { mReason = value; }
        }
        public string StartTriggerLines
        {
            get { return mStartTriggerLines; }
            set { mStartTriggerLines = value; }
        }

        public string StopTriggerLines
        {
            get { return mStopTriggerLines; }
            set { mStopTriggerLines = value; }
        }

        public ITagInfo[] TagList
        {
            get { return mTagList; }
            // This cast throws if the array given is not actually a TagInfo[].
            set { mTagList = (TagInfo[])value; }
        }

        public string MACAddress
        {
            get { return mMACAddress; }
            set { mMACAddress = value; }
        }
    }

    /// <summary>
    /// Holds only information needed to connect to the reader
    /// </summary>
    /// 
    //
    // COM object for the reader info for a particular reader.
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("A6014A6C-1BE6-4b67-8EAF-19E9A03E4F19")]
    public class ReaderInfo : IReaderInfo
    {
        internal ComInterface mInterfaceType = ComInterface.enumSerial;
        internal string mIPAddress = null;
        internal int mTelnetPort = 23;
        internal int mComPort = 1;
        internal string mName = null;
        internal string mType = null;
        internal int mLatestHeartbeat = 0;
        internal int mHeartBeatTime = 30;
        internal string mMACAddress = null;

        public ReaderInfo() { }

        public ReaderInfo(ReaderInfo r)
        {
            mInterfaceType = r.InterfaceType;
            mIPAddress = r.IPAddress;
            mTelnetPort = r.TelnetPort;
            mComPort = r.ComPort;
            mName = r.Name;
            mType = r.Type;
            mLatestHeartbeat = r.LatestHeartbeat;
            mHeartBeatTime = r.HeartBeatTime;
            mMACAddress = r.MACAddress;
        }
        public ComInterface InterfaceType
        {
            get { return mInterfaceType; }
            set { mInterfaceType = value; }
        }

        public string IPAddress
        {
            get { return mIPAddress; }
            set { mIPAddress = value; }
        }
        public int TelnetPort
        {
            get { return mTelnetPort; }
            set { mTelnetPort = value; }
        }
        public int ComPort
        {
            get { return mComPort; }
            set { mComPort = value; }
        }
        public string Name
        {
            get { return mName; }
            set { mName = value; }
        }
        public string Type
        {
            get { return mType; }
            set { mType = value; }
        }
        public int LatestHeartbeat
        {
            get { return mLatestHeartbeat; }
            set { mLatestHeartbeat = value; }
        }

        public int HeartBeatTime
        {
            get { return mHeartBeatTime; }
            set { mHeartBeatTime = value; }
        }

        public string MACAddress
        {
            get { return mMACAddress; }
            set { mMACAddress = value; }
        }
    }


    /// <summary>
    ///  Class to hold reader state app far it was set by the app
    /// </summary>
    internal class CReaderState
    {
        /// <summary>
        /// This field is static, so every CReaderState instance shares one table. The copy
        /// constructor only reassigns the shared reference.
        /// </summary>
        static Hashtable mhtState = null;

        internal Hashtable StateHashtable
        {
            get { return mhtState; }
            set { mhtState = value; }
        }

        internal CReaderState() { }

        internal CReaderState(CReaderState state)
        {
            mhtState = state.StateHashtable;
        }
    }

    //
    // Implementation of the TagInfo COM object.  Used to send tag read data.
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("826AA37F-B86D-45f6-BF38-6A52518832F6")]
    public class TagInfo : ITagInfo
    {
        internal string mTagID;
        internal string mTagCRC;
        internal string mDiscoveryTime;
        internal int mAntenna;
        internal int mReadCount;
        internal string mLastSeenTime;
        internal int mRxAntenna;
        internal int mTxAntenna;
        internal string mTagData;
        internal RFIDProtocol mProtocol = RFIDProtocol.enumEPCglobalC1;

        public TagInfo()
        {
        }
        public TagInfo(TagInfo tag)
        {
            mTagID = tag.TagID;
            mTagCRC = tag.TagCRC;
            mDiscoveryTime = tag.DiscoveryTime;
            mAntenna = tag.Antenna;
            mReadCount = tag.ReadCount;
            mLastSeenTime = tag.LastSeenTime;
            mProtocol = tag.Protocol;
            mRxAntenna = tag.RxAntenna;
            mTxAntenna = tag.TxAntenna;
            mTagData = tag.TagData;
        }
        public string TagID
        {
            get { return mTagID; }
            set { mTagID = value; }
        }

        public string TagCRC
        {
            get { return mTagCRC; }
            set { mTagCRC = value; }
        }

        public string DiscoveryTime
        {
            get { return mDiscoveryTime; }
            set { mDiscoveryTime = value; }
        }

        public string LastSeenTime
        {
            get { return mLastSeenTime; }
            set { mLastSeenTime = value; }
        }

        public int Antenna
        {
            get { return mAntenna; }
            set { mAntenna = value; }
        }

        public int ReadCount
        {
            get { return mReadCount; }
            set { mReadCount = value; }
        }

        public int RxAntenna
        {
            get { return mRxAntenna; }
            set { mRxAntenna = value; }
        }

        public int TxAntenna
        {
            get { return mTxAntenna; }
            set { mTxAntenna = value; }
        }

        public RFIDProtocol Protocol
        {
            get { return mProtocol; }
            set { mProtocol = value; }
        }
        public string TagData
        {
            get { return mTagData; }
            set { mTagData = value; }
        }
    }

    //
    // Base class for the serial and telnet connection objects.
    internal class CBaseConnectionToReader
    {


        private volatile bool mbConnected = false;
        //
        // Socket event delegate definitions.
        internal virtual event ConnectDelegate Connected;                  //  Called when a Socket is established - microsoft implementation
        internal virtual event DisconnectDelegate Disconnected;            //  Called when a Socket is closed - microsoft implementation
        internal virtual event MessageDelegate MessageReceived;            //  Called whenever a complete message is received
        internal virtual event DataDelegate DataReceived;                  //  Called when data is received - parameter contains the data                                                                         
        //
        // Socket state properties and methods.
        internal virtual bool IsConnected                           //  Connected property, true if connected
        {
            get { return mbConnected; }
            set { mbConnected = value; }
        }
        internal virtual string ClassName                           //  Name of the connection class
        {
            get { return "CBaseConnectionToReader"; }
        }
        // Specific Object state properties methods.
        //
        private int miTimeout = 4000;
        internal virtual int Timeout                                  //  Time to wait for some data to be read
        {
            get { return miTimeout; }
            set { miTimeout = value; }
        }
        //
        // Socket open and close methods.
        internal virtual int Open()                                 //  Initializes the socket connection
        {
            return 0;
        }

        //
        internal virtual void Close()                               //  Closes the socket connection
        {
        }

        //
        // Socket messaging methods.
        internal virtual void Send(string strToSend)
        {
        }
        internal virtual string SendReceiveMessage(string strToSend, bool bPrompt)
        {
            return "";
        }

        internal CBaseConnectionToReader()
        { // Constructor.
        }

        internal virtual void Dispose()
        {
        }
    }

}
