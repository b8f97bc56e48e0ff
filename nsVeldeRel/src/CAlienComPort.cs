/*
 * Drives a reader over a serial port: commands go out on a short-lived writer thread, and a
 * background reader thread collects incoming characters into a byte buffer, checking it at each
 * line feed or NUL. In the default asynchronous mode, finished lines and finished messages are
 * queued. A message is text ending in a NUL, or in the ready prompt after a reboot command. A 100
 * ms timer hands queued items to the DataReceived and MessageReceived events. In synchronous mode,
 * set by TransactSync, a finished reply is instead stored in msMessage, which TransactSync polls
 * until it arrives or the command's timeout runs out.
 */
using nsAlienSS;
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Threading;
using System.Timers;

namespace nsVeldeRel
{
    internal class CAlienComPort : CBaseConnectionToReader
	{
        /// <summary>
        /// The serial stream is created in the constructor and reused by every Open; the writer and
        /// the reader both wrap it.
        /// </summary>
        private SerialStream mSS;

        private StreamWriter mSW;
        private StreamReader mSR;
        private Thread mResponseReaderThread;
        /// <summary>
        /// Fires on a thread-pool thread every miUpdateInterval ms, so event handlers run apart
        /// from the reader thread.
        /// </summary>
        private System.Timers.Timer mTimer;

        internal Thread ReadThread
        {
            get { return mResponseReaderThread; }
            set { mResponseReaderThread = value; }
        }

        /// <summary>
        /// Exposes mbSync, which marks a synchronous exchange in progress and also makes
        /// ManageResponse store replies in msMessage instead of the queues.
        /// </summary>
        internal bool SyncFlag
        {
            get { return mbSync; }
            set { mbSync = value; }
        }

        internal SerialStream CurrentSS
        {
            get { return mSS; }
        }

        internal StreamWriter CurrentStream
        {
            get { return mSW; }
            set { mSW = value; }
        }

        internal string Command
        {
            get { return msCommand; }
            set { msCommand = value; }
        }

        internal bool Writing
        {
            get { return mbWriting; }
            set { mbWriting = value; }
        }

        internal bool WriteStatus
        {
            get { return mbWriteStatus; }
            set { mbWriteStatus = value; }
        }

        internal bool ReadStatus
        {
            get { return mbReadStatus; }
            set { mbReadStatus = value; }
        }

        internal int RebootTimeout
        {
            get { return miRebootTimeout; }
            set { miRebootTimeout = value; }
        }

        internal int DataTimeout
        {
            get { return miDataTimeout; }
            set { miDataTimeout = value; }
        }

        internal string PortName
        {
            get { return msPort; }
            set { msPort = value; }
        }

        internal int BaudRate
        {
            get { return miBaudRate; }
            set { miBaudRate = value; }
        }

        internal override bool IsConnected
        {
            get { return mbOpen; }
            set { mbOpen = value; }
        }

        internal override string ClassName
        {
            get { return "CAlienComPort"; }
        }

        /// <summary>
        /// Completion timeout in milliseconds for ordinary commands; MicroReboot commands wait
        /// three times this value.
        /// </summary>
        internal override int Timeout
        {
            get { return miCompletionTimeout; }
            set { miCompletionTimeout = value; }
        }

        internal override event ConnectDelegate Connected;
        internal override event DisconnectDelegate Disconnected;
        internal override event MessageDelegate MessageReceived;
        internal override event DataDelegate DataReceived;

        /// <summary>
        /// Writes s on a separate background thread and waits up to a timeout chosen from the
        /// command text. The writer's NewLine is empty, so s must already carry its own line
        /// ending. With defaults, "reboot" waits 20000 ms and sets mbRebooting, "microreboot" waits
        /// 3 × 4000 = 12000 ms, and anything else waits 4000 ms.
        /// </summary>
        internal override void Send(string s)
        {
            int t;
            // && binds tighter than ||, so this reads: (contains REBOOT but not MICROREBOOT) or
            // contains FACTORYSETTINGS.
            if (s.ToUpper().IndexOf("REBOOT") >= 0 && s.ToUpper().IndexOf("MICROREBOOT") == -1 || s.ToUpper().IndexOf("FACTORYSETTINGS") >= 0)
            {
                // mbRebooting makes ManageResponse wait for the ready prompt instead of the NUL
                // command prompt.
                mbRebooting = true;
                t = miRebootTimeout;
            }
            else if (s.ToUpper().IndexOf("MICROREBOOT") >= 0)
            {
                mbRebooting = false;
                t = miCompletionTimeout * 3;
            }
            else
            {
                mbRebooting = false;
                t = miCompletionTimeout;
            }
            string error = "";
            if (mbOpen)
            {
                mbWriteStatus = false;
                Command = s;
                Thread writeThread = new Thread(new ThreadStart(WriteLineThread));
                writeThread.Name = "Write Line Thread";
                writeThread.IsBackground = true;
                writeThread.Start();
                Thread.Sleep(1);
                // Join returns when the write finishes or after t ms; a write still blocked then
                // leaves mbWriteStatus false and is reported as a failure.
                writeThread.Join(t);
                if (!mbWriteStatus)
                {
                    error = "Cannot write to Com Port";
                }
                // Cleared even after a timeout, so WriteLineThread does not refuse the next Send
                // as busy.
                mbWriting = false;
            }
            else
            {
                error = "Com port not ready";
                mbWriting = false;
            }

            if (error != "")
            {
                throw new Exception(error);
            }

        }

        /// <summary>
        /// Performs one command and returns its cleaned reply. Only one call may run at a time,
        /// guarded by mbSync, and a concurrent second call throws instead of waiting.
        /// </summary>
        internal override string SendReceiveMessage(string strToSend, bool bPrompt)
        {
            if (mbSync)
            {
                throw new Exception("SendReceiveMessage() busy.");
            }
            if (!mbOpen)
            {
                throw new Exception("Com port is not open");
            }
            mbSync = true;
            string strLocalMessage = strToSend;
            // CRLF is appended because the writer adds no terminator: "get x" becomes "get x\r\n".
            if (!strToSend.EndsWith("\r\n"))
            {
                strLocalMessage += "\r\n";
            }
            string error = "";
            string sResponse = "";
            try
            {
                if (!bPrompt)
                {
                    // Without a prompt, the message is prefixed with character 0x01, and the reply
                    // below is reduced to its value part.
                    strLocalMessage = Convert.ToChar(0x01) + strLocalMessage;
                }
                sResponse = TransactSync(strLocalMessage);
                // TransactSync returns "No response" when the reply equals the sent text; callers
                // receive an empty string instead.
                if (sResponse == "No response")
                {
                    sResponse = "";
                }
                else if (sResponse.IndexOf("Error") >= 0 && strLocalMessage.ToUpper().IndexOf("REBOOT") == -1 && strLocalMessage.ToUpper().IndexOf("FACTORYSETTINGS") == -1)
                {
                    error = sResponse;
                }
                else
                {
                    if (!bPrompt)
                    {
                        string[] tokens = sResponse.Split('=');
                        // Exactly one '=' gives two tokens, and only the text after it is kept:
                        // "ReaderName = Foo\r\n\0" becomes "Foo". With no '=' or several, the
                        // whole reply is kept, trimmed and without its "\r\n\0" tail.
                        if (tokens.GetUpperBound(0) == 1)
                        {
                            sResponse = tokens[1].Replace("\r\n" + Convert.ToChar(0), "").Trim();
                        }
                        else
                        {
                            sResponse = sResponse.Replace("\r\n" + Convert.ToChar(0), "").Trim();
                        }

                        // Removes any NUL still inside the text, such as one that did not follow a
                        // CRLF.
                        sResponse = sResponse.Replace("\0", "");
                    }
                }
            }
            catch (Exception e)
            {
                // mbSync is cleared before rethrowing, so a failed exchange does not leave later
                // calls refused as busy.
                mbSync = false;
                throw;
            }

            mbSync = false;
            return sResponse;

        }

        /// <summary>
        /// Starts the dispatch timer at once, before any port is opened; the timer only drains
        /// queues, which stay empty until data arrives.
        /// </summary>
        internal CAlienComPort()
        {
            mSS = new SerialStream();
            mTimer = new System.Timers.Timer(miUpdateInterval);
            mTimer.Elapsed += new ElapsedEventHandler(mTimer_Elapsed);
            mTimer.AutoReset = true;
            mTimer.Start();
        }

        internal override void Dispose()
        {
            // Setting mbDisposing makes the reader loop exit at its next check.
            mbDisposing = true;
            // An open port is closed first: its reader thread ends and the device is released.
            if (mbOpen)
            {
                Close(true);
            }
            if (mTimer != null)
            {
                mTimer.Close();
                mTimer = null;
            }


            if (mSR != null)
            {
                mSR = null;
            }
            if (mSS != null)
            {
                mSS = null;
            }
        }

        /// <summary>
        /// Reopens if already open, which raises Disconnected first. On success it starts the
        /// reader thread, sets mbOpen, raises Connected and returns 0. Any exception from the
        /// stream is rethrown wrapped, with its message prefixed.
        /// </summary>
        internal override int Open()
        {
            int errorcode = 0;

            if (mbOpen)
            {
                Close();
            }

            try
            {
                CurrentSS.Open(msPort);
                if (!CurrentSS.SetPortSettings((uint)miBaudRate))
                {
                    // -1 means the port opened but the baud rate could not be applied. The port
                    // is closed again and mbOpen stays false.
                    CurrentSS.Close();
                    return -1;
                }
                CurrentSS.SetTimeouts(miDataTimeout, 0, 0, 0, 0);
                mSW = new StreamWriter(mSS, Encoding.ASCII);
                // An empty NewLine makes WriteLine send the command text with no terminator added.
                mSW.NewLine = "";

                mResponseReaderThread = new Thread(new ThreadStart(ReadResponseThread));
                mResponseReaderThread.Name = "Serial Response Thread";
                mResponseReaderThread.Start();
                Thread.Sleep(1);
                // mbOpen is set only after the reader thread starts, so Send is refused until
                // then.
                mbOpen = true;

                if (Connected != null)
                {
                    Connected();
                }

            }
            catch (Exception e)
            {
                throw new Exception("Exception opening Com Port: " + e.Message, e);
            }
            return errorcode;
        }

        internal int Open(string sport)
        {
            msPort = sport;

            return Open();
        }

        /// <summary>
        /// Stops the reader thread, closes the stream and drops the writer and reader. Disconnected
        /// is raised even when the port was not open.
        /// </summary>
        internal override void Close()
        {
            if (mResponseReaderThread != null && mResponseReaderThread.IsAlive)
            {
                mResponseReaderThread.Abort();
            }
            if (CurrentSS != null)
            {
                CurrentSS.Close();
                mbOpen = false;
                mSW = null;
                mSR = null;
            }
            if(Disconnected != null)
            {
                Disconnected("Disconnected by the user");
            }
            

        }

        /// <summary>
        /// Same teardown without the IsAlive and null checks; with bSilent true no Disconnected
        /// event is raised, which is how Dispose calls it.
        /// </summary>
        internal void Close(bool bSilent)
        {
            if (mResponseReaderThread != null)
            {
                mResponseReaderThread.Abort();
            }
            CurrentSS.Close();
            mbOpen = false;
            mSW = null;
            mSR = null;

            if (!bSilent)
            {
                if (Disconnected != null)
                {
                    Disconnected("Disconnected by the user");
                }
            }
        }

        /// <summary>
        /// Discards pending data everywhere: the serial stream's buffer via its Purge, both queues,
        /// any stored synchronous reply, and the partial bytes in maBytes by resetting miCnt and
        /// miLinePtr.
        /// </summary>
        internal void Purge()
        {
            mSS.Purge();
            mMessagesQ.Clear();
            mLinesQ.Clear();
            msMessage = "";
            miCnt = 0;
            miLinePtr = 0;
        }

        //Private constants and variables
        private bool mbDisposing = false;

        private bool mbOpen = false;
        private string msPort = "COM1";
        private int miBaudRate = 115200;
        private int miDataTimeout = 20;
        private int miCompletionTimeout = 4000;
        /// <summary>
        /// Milliseconds allowed for reboot and factory-settings commands, which are answered by the
        /// ready prompt rather than the NUL prompt.
        /// </summary>
        private int miRebootTimeout = 20000;
        private string msCommand = "";
        private volatile bool mbWriteStatus = false;
        private volatile bool mbReadStatus = false;
        private volatile bool mbWriting = false;
        private volatile bool mbRebooting = false;
        /// <summary>
        /// True while a synchronous exchange waits for its reply; ManageResponse clears it once a
        /// full reply is stored.
        /// </summary>
        private volatile bool mbSync = false;
        /// <summary>
        /// Holds the last complete synchronous reply; GetSynchMessage reads and empties it under
        /// moMessageLock.
        /// </summary>
        private string msMessage = "";
        private readonly object moMessageLock = new object();
        /// <summary>
        /// maBytes holds bytes received since the last complete message, miCnt counts them, and
        /// miLinePtr marks where the next unqueued line starts.
        /// </summary>
        private byte[] maBytes = new byte[2048];
        private int miCnt = 0;
        private int miLinePtr = 0;
        private Queue mMessagesQ = new Queue();
        private Queue mLinesQ = new Queue();

        private int miUpdateInterval = 100;
        /// <summary>
        /// Makes an Elapsed call that arrives while a previous one is still dispatching return at
        /// once.
        /// </summary>
        private volatile bool mbInsideElapsed = false;

        /// <summary>
        /// Stops the timer, hands queued lines and then messages to their events, and restarts it.
        /// A queue is drained only when its event has a handler, so without one its items wait
        /// until Purge.
        /// </summary>
        private void mTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (mbInsideElapsed) { return; }
            mbInsideElapsed = true;
            if (mTimer != null)
            {
                // Stopping the timer during dispatch keeps slow handlers from piling up further
                // Elapsed calls.
                mTimer.Stop();
                try
                {
                    string sLine;
                    string sMessage;

                    if (DataReceived != null)
                    {
                        lock (mLinesQ.SyncRoot)
                        {
                            while (mLinesQ.Count > 0)
                            {
                                sLine = (string)mLinesQ.Dequeue();
                                if (sLine.Length > 0)
                                {
                                    DataReceived(sLine);
                                }
                            }
                        }
                    }

                    if (MessageReceived != null)
                    {
                        lock (mMessagesQ.SyncRoot)
                        {
                            while (mMessagesQ.Count > 0)
                            {
                                sMessage = (string)mMessagesQ.Dequeue();
                                if (sMessage.Length > 0)
                                {
                                    MessageReceived(sMessage);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    //we do nothing in this event handler
                }
                mTimer.Start();
            }
            mbInsideElapsed = false;
        }


        /// <summary>
        /// Reads one character at a time and appends it to maBytes. A line feed (10) or NUL (0) can
        /// end a line or message, so ManageResponse is called only then.
        /// </summary>
        private void ReadResponseThread()
        {
            mSR = new StreamReader(mSS, Encoding.ASCII);

            try
            {
                while (mSS != null && !mbDisposing && mSR != null)
                {
                    int cData = mSR.Read();
                    // -1 means nothing was returned on this pass, and the loop simply reads again.
                    if (cData != -1)
                    {
                        maBytes[miCnt] = (byte)cData;
                        miCnt++;

                        // The buffer grows as soon as it is full: with miCnt at 2048 in a
                        // 2048-byte buffer, it is replaced by AlienUtils.redim asked for size 4096
                        // before the next byte goes to index 2048.
                        if (miCnt > maBytes.Length - 1)
                        {
                            maBytes = AlienUtils.redim(maBytes, miCnt * 2);
                        }

                        if (cData == 10 || cData == 0x00)
                        {
                            ManageResponse();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                //We do nothing with exception.
                mSR = null;
            }
        }

        /// <summary>
        /// Writes Command on its own thread so Send can give up after a timeout. Success is
        /// signalled only through mbWriteStatus, since every exception here is caught, including
        /// the busy case.
        /// </summary>
        private void WriteLineThread()
        {
            try
            {
                if (mbWriting)
                {
                    throw new Exception("Writing busy");
                }
                else
                {
                    mbWriting = true;
                    CurrentStream.WriteLine(Command);
                    CurrentStream.Flush();

                    mbWriteStatus = true;
                }
            }
            catch (Exception)
            {
                mbWriteStatus = false;
            }
        }


        /// <summary>
        /// Serializes exchanges with lock(this), empties leftover replies and buffers, sends the
        /// text, then polls GetSynchMessage without sleeping until a reply appears or the timeout
        /// passes. An empty string is not sent and gives an empty result.
        /// </summary>
        internal string TransactSync(string strToSend)
        {
            lock (this)
            {
                int timeOut = 0;
                string sTemp = strToSend.ToUpper().Trim();
                if (sTemp.IndexOf("REBOOT") >= 0 && sTemp.IndexOf("MICROREBOOT") == -1 || sTemp.IndexOf("FACTORYSETTINGS") >= 0)
                {
                    mbRebooting = true;
                    timeOut = miRebootTimeout;
                }
                else if (sTemp.IndexOf("MICROREBOOT") >= 0)
                {
                    mbRebooting = false;
                    timeOut = miCompletionTimeout * 3;
                }
                else
                {
                    mbRebooting = false;
                    timeOut = miCompletionTimeout;
                }

                // mbSync is set before Purge so bytes arriving afterwards go to msMessage rather
                // than the queues; the first GetSynchMessage discards any stale stored reply.
                mbSync = true;
                GetSynchMessage();//to clean up message in synch mode
                Purge();

                DateTime endTime, startTime;
                startTime = DateTime.Now;
                string sResponse = "";
                if (strToSend.Length > 0)
                {
                    Send(strToSend);
                    sResponse = GetSynchMessage();
                    endTime = DateTime.Now;
                    TimeSpan ts;
                    // TotalSeconds * 1000 is elapsed milliseconds. With a 4000 ms timeout, the
                    // loop stops once 4000 ms pass with no stored reply, leaving sResponse empty.
                    for (ts = endTime.Subtract(startTime); sResponse == "" && ts.TotalSeconds * 1000 < timeOut; sResponse = GetSynchMessage())
                    {
                        endTime = DateTime.Now;
                        ts = endTime.Subtract(startTime);
                    }
                }

                // A reply identical to the sent text is treated as no reply.
                if (sResponse == strToSend)
                {
                    sResponse = "No response";
                }
                mbSync = false;

                return sResponse;
            }
        }

        /// <summary>
        /// Returns the stored reply and empties it, so each reply is returned once; returns "" when
        /// none is waiting.
        /// </summary>
        private string GetSynchMessage()
        {
            string messageToReturn = "";
            lock (moMessageLock)
            {
                if (msMessage.Length > 0)
                {
                    messageToReturn = msMessage;
                    msMessage = "";
                }
            }

            return messageToReturn;
        }

        /// <summary>
        /// Called by the reader thread after each line feed or NUL. The end marker is the NUL
        /// command prompt, or "Ready\r\n\r\n" while mbRebooting is set.
        /// </summary>
        private void ManageResponse()
        {
            string strCmdPrompt = "\0";
            string sReadyPrompt = "Ready\r\n\r\n";
            string sWatchFor;
            if (mbRebooting)
            {
                sWatchFor = sReadyPrompt;
            }
            else
            {
                sWatchFor = strCmdPrompt;
            }
            if (!mbSync)
            {
                string sTemp;
                // In asynchronous mode, bytes since miLinePtr are queued as a line when they end
                // in CRLF. With buffer "abc\r\n" and miLinePtr 0, "abc\r\n" is queued and
                // miLinePtr moves to 5. A segment ending in NUL is not queued as a line.
                if (miCnt > miLinePtr)
                {
                    sTemp = System.Text.Encoding.ASCII.GetString(maBytes, miLinePtr, miCnt - miLinePtr);
                    if (sTemp.EndsWith("\r\n"))
                    {
                        lock (mLinesQ.SyncRoot)
                        {
                            mLinesQ.Enqueue(sTemp);
                        }
                        miLinePtr = miCnt;
                    }
                }
                // When the whole buffer ends with the marker, it becomes one message, including
                // lines already queued; the buffer is then reset and reboot waiting ends.
                sTemp = System.Text.Encoding.ASCII.GetString(maBytes, 0, miCnt);
                if (sTemp.EndsWith(sWatchFor))
                {
                    lock (mMessagesQ.SyncRoot)
                    {
                        mMessagesQ.Enqueue(sTemp);
                    }
                    miCnt = 0;
                    miLinePtr = 0;
                    if (mbRebooting)
                    {
                        mbRebooting = false;
                    }
                }
            }
            else
            {
                // In synchronous mode no lines are queued; a complete reply is stored for
                // GetSynchMessage, and clearing mbSync sends later bytes back to the queues.
                string sTemp = Encoding.ASCII.GetString(maBytes, 0, miCnt);
                if (sTemp.EndsWith(sWatchFor))
                {
                    lock (moMessageLock)
                    {
                        msMessage = sTemp;
                    }
                    mbSync = false;
                    miCnt = 0;
                    miLinePtr = 0;
                    if (mbRebooting)
                    {
                        mbRebooting = false;
                    }
                }
            }
        }
    }
}
