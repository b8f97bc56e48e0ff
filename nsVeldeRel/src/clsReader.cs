using System;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Timers;
using System.Threading;
using System.Collections;

namespace nsVeldeRel
{
   /// <summary>
   ///    This is a sample class intended to demonstrate how to interface with
   ///    ALR-9XXX RFID reader products.
   /// </summary>

   //Class’ GUID
   [GuidAttribute("67B002F2-442D-4e1e-8950-8BBF082295FC")]
   //Events interface
   [ComSourceInterfaces(typeof(nsVeldeRel.IPelreTixEvents))]
   //No class interface is generated
   [ClassInterface(ClassInterfaceType.None)]
   public sealed class clsReader : CBaseReader, IReaderCOM
   {
      #region Constants

      private const char zeroChar = '\0';
      #endregion

      #region Event and Event Handler declarations

      /// <summary>
      /// The data received event handler for .NET use
      /// </summary>
      public override event CBaseReader.DataReceivedEventHandler DataReceived;

      /// <summary>
      /// The message received event handler for .NET use		
      /// </summary>	
      public override event CBaseReader.MessageReceivedEventHandler MessageReceived;

      /// <summary>		
      /// The connected event handler for .NET use	
      /// </summary>	
      public override event CBaseReader.ConnectedEventHandler Connected;

      /// <summary>		
      /// The disconnected event handler for .NET use
      /// </summary>	
      public override event CBaseReader.DisconnectedEventHandler Disconnected;

      /// <summary>		
      /// The readerstate changed event handler for .NET use	
      ///	</summary>	
      public override event CBaseReader.ReaderStateChangedEventHandler ReaderStateChanged;

      #endregion

      #region Private Variables

      // telnet connection to the reader
      private CTelnetCom mTelnetCom;

      // timer running the auto-state control
      private System.Timers.Timer mTimer;

      // data members
      private CAlienComPort mSerialCom = new CAlienComPort();     // Create CPort Object

      private int miConnectionTime = 0;

      private ReaderInfo mReaderInfo = new ReaderInfo();
      private CReaderState mReaderState = new CReaderState();
      private int miUpdateInterval = 1000;              // in msec
      // Flag to stop automatic updates
      private volatile bool mbInsideElapsed = false;
      // flags to enable/disable event monitoring or sending updates
      private volatile bool mbStateMonitoring = false;
      //==============================
      // auto mode monitoring variables

      //allow to set the wait time between send/receive calls
      // while instream
      private int miTimeWaitWhenBusy = 100;

      //allow to set the number of times retry before throwing busy
      // exception
      private int miRetriesWhenBusy = 10;

      //==============================
      // tag accumulation....
      private CAccumulatedTagList mAccumulatedTagList = new CAccumulatedTagList();

      private volatile bool mbAccumulateTags = false;
      //==============================
      // connection monitoring

      private volatile bool mbQuitOnSocketFailure = false;

      private volatile bool mbForceUpdates = false;


      // data member for thread lockint
      private object moPadLock = new object();

      #endregion


      #region Private Methods

      private void mSerialCom_Connected()
      {
         mbConnected = true;
         if (Connected != null) Connected();
      }

      private void mSerialCom_Disconnected(string message)
      {
         mbConnected = false;
         if (Disconnected != null) Disconnected(message);
      }

      private void mSerialCom_DataReceived(string data)
      {
         if (!mbInSendReceive)
         {
            if (mbConnected)
               if (null != DataReceived) DataReceived(data);
            if (data.IndexOf("Boot> Ready") == 0)
            {
               lock (mQUpdateFlags.SyncRoot)
               {
                  mQUpdateFlags.Enqueue(true);
               }
            }
         }
      }

      private void mSerialCom_MessageReceived(string data)
      {
         if (null != MessageReceived) MessageReceived(data);
         if (data.IndexOf("Boot> Ready") == 0)
         {
            lock (mQUpdateFlags.SyncRoot)
            {
               mQUpdateFlags.Enqueue(true);
            }
         }
      }
      private void mTelnetCom_DataReceived(string data)
      {
         if (!mbInSendReceive)
         {
            {
               if (mbConnected)
                  if (null != DataReceived) DataReceived(data);
               if (data.IndexOf("Boot> Ready") == 0)
               {
                  lock (mQUpdateFlags.SyncRoot)
                  {
                     mQUpdateFlags.Enqueue(true);
                  }
               }
            }
         }
      }

      private void mTelnetCom_MessageReceived(string data)
      {
         if (null != MessageReceived) MessageReceived(data);
         if (data.IndexOf("Boot> Ready") == 0)
         {
            lock (mQUpdateFlags.SyncRoot)
            {
               mQUpdateFlags.Enqueue(true);
            }
         }
      }

      private void mTelnetCom_Disconnected(string msg)
      {
         mbConnected = false;
         if (Disconnected != null) Disconnected(msg);
      }

      #endregion

      #region Methods

      //
      //======================================================
      // class constructor 
      /// <summary>
      /// constructor for the clsReader class.  Create tag monitoring comport event
      /// </summary>
      public clsReader()
      {
         //create internal timer to run the auto-state control
         mTimer = new System.Timers.Timer(miUpdateInterval);
         mTimer.Elapsed += new System.Timers.ElapsedEventHandler(mTimer_Elapsed);
         mTimer.AutoReset = true;
         mTimer.Enabled = mbStateMonitoring;

      }
      //
      //==================================================
      // class destructor

      public override void Dispose()
      {
         mbDisposing = true;

         Disconnect();

         if (mSerialCom != null)
         {
            mSerialCom.Close();
            mSerialCom.Dispose();
         }

         if (mTelnetCom != null)
         {
            mTelnetCom.Close();
            mTelnetCom.Dispose();
         }

      }

      //
      //================================================
      // Message sending and receiving methods

      /// <summary>
      /// Send string and receive a response from reader
      /// </summary>
      /// <param name="strToSend">The string to send to the Reader, e.g. "get attributes\r\n"</param>
      /// <param name="bPrompt">A bool indicating whether or not reader response should contain a prompt</param>
      /// <returns>A sting with the value of the Reader's response</returns>
      public override string SendReceive(string strToSend, bool bPrompt)
      {
         if (!mbConnected)
         {
            throw new Exception("Error: Not Connected!");
         }

         // manage reentrant calls	
         int i = 0;
         // A call already running SendReceive sets this flag; wait up to miRetriesWhenBusy polls
         // of miTimeWaitWhenBusy ms (10 x 100 = about 1 second by default) before giving up with
         // "Busy". The flag check is not atomic, so it only narrows reentry; commandResponse's
         // lock serializes the actual port access.
         while (mbInSendReceive)
         {
            i++;
            if (i > miRetriesWhenBusy)
               throw new Exception("Busy");
            Thread.Sleep(miTimeWaitWhenBusy);
         }

         // Set before the transact so the DataReceived handlers stop forwarding bytes that belong
         // to this command's reply.
         mbInSendReceive = true;

         string strCommand = strToSend;

         if (!strToSend.EndsWith("\r\n"))
         {
            strCommand += "\r\n";
         }
         string strReceived = "";
         string sOut = "";

         try
         {
            if (!bPrompt)
            {
               // A leading char 1 tells the reader to answer without its prompt; callers that want
               // the prompt pass bPrompt = true.
               strCommand = ((char)1) + strCommand;
            }

            strReceived = commandResponse(strCommand);

            // Is it a bye? 
            // i don't think we want to check for Exit here, a case
            // could be made for the Exit command, but lets keep it focused
            // on just the Leave command (as if the socket were being closed

            if (strReceived.IndexOf("Bye!") != -1)
            {
               // "Bye!" means the reader ended the session, so connection state is dropped and an
               // empty string is returned rather than a formatted reply.
               mbConnected = false;   // kill the comport communications to allow us to release it
               if (Disconnected != null)
               {
                  Disconnected(strReceived);
               }
               sOut = "";
            }
            else if (strReceived != "No response")
            {
               // Is it an error? we need a more reliable way to check
               // if we got back an error
               if (strReceived.IndexOf("Error") >= 0)
               {
                  // Errors that can be handles... if we are polling then we may get this error
                  if (strReceived.IndexOf("Error 27") >= 0 && mbForceUpdates == true)
                  {
                     // Set AutoMode Reset and then try again
                     commandResponse((Char)0 + "Set AutoMode = Off\r\n");
                     // Error 27 is retried only when ForceUpdates is on: auto mode is switched off
                     // around one resend of the same command and then switched back on.
                     strReceived = commandResponse(strCommand);
                     commandResponse((Char)0 + "Set AutoMode = On\r\n");
                     sOut = formatResponse(strReceived);
                  }
                  // user wants to do something for which we must return a simple string
                  // or which will perturb the reader causing us to lose track of reader state
                  else if (strCommand.ToUpper().IndexOf("REBOOT") >= 0 || 
                     strCommand.ToUpper().IndexOf("FACTORYSETTINGS") >= 0 ||
                     ((strToSend.ToUpper().Trim() == "INFO" || strToSend.ToUpper().Trim() == "I"
                     || strToSend.ToUpper().Trim() == "INFORMATION") && strReceived.ToUpper().IndexOf("AUTOMODE") >= 0))
                  {
                     // Reboot, factory reset and an info reply that mentions AutoMode are handed
                     // back raw even when they contain "Error", so callers get the full text
                     // instead of an exception.
                     sOut = strReceived;
                  }
                  else
                     // Any other errors should be thrown
                     throw new Exception(strReceived);
               }
               else
               {
                  // format the response before returning it.
                  sOut = formatResponse(strReceived);
               }
            }
         }
         catch (Exception)
         {
            // bail out of this method in an error
            mSerialCom.SyncFlag = false;
            // The busy flag must be cleared on every failure path, otherwise every later call
            // spins until "Busy".
            mbInSendReceive = false;
            throw;
         }

         // trigger update of the reader state object if it might change
         if (mbStateMonitoring)
         {
            // Any command with "=" (a Set), a reboot, an auto mode reset or a factory reset may
            // change reader state, so one refresh request is queued for the timer.
            if ((strCommand.IndexOf("=") >= 0) ||
            (strCommand.ToUpper().IndexOf("REBOOT") >= 0) ||
            (strCommand.ToUpper().IndexOf("AUTOMODERESET") >= 0) ||
            (strCommand.ToUpper().IndexOf("FACTORYSETTINGS") >= 0))
            {
               lock (mQUpdateFlags.SyncRoot)
               {
                  mQUpdateFlags.Enqueue(true);
               }
            }
         }

         // Cleared only after the refresh request is queued, so the timer cannot slip in between.
         mbInSendReceive = false;
         return sOut;
      }

      /// <summary>
      /// Really execute the command and return the result
      /// </summary>
      /// <param name="command">String containing command to be executed.</param>
      /// <returns>The reader's raw response</returns>

      private string commandResponse(string command)
      {
         string sReceived = null;
         // check if the user wants to talk over a com port or socket
         // call the appropriate send & response methods.
         lock (moPadLock)
         {

            // One lock covers both transports, so the timer thread and user calls never interleave
            // bytes on the link.
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial)
            {
               //clear the port buffer before sending a command
               // may have some partial junk that will confuse us later
               mSerialCom.Purge();
               // Purging first drops partial leftovers so the synchronous read sees only this
               // command's reply.
               sReceived = mSerialCom.TransactSync(command);
            }
            else
            {
               sReceived = mTelnetCom.TransactSync(command);
            }
         }
         return sReceived;
      }

      /// <summary>
      /// Format a reader batch response
      /// </summary>
      /// <param name="response"> A string containing the response from the reader.</param>
      /// <returns>A string where the reader response has been cleansed</returns>
      private string formatResponse(string response)
      {
         string strOut = null;
         string[] strTemp;

         // strip the chars the reader returns back to the host
         strTemp = response.Split(new char[] { '=' });
         // Exactly one '=' means a "Name = value" reply and only the value is kept, e.g. "AutoMode
         // = ON\r\n\0" gives "ON". Replies with zero or several '=' are kept whole.
         if (strTemp.GetUpperBound(0) == 1)
         {
            strOut = strTemp[1].Replace("\r\n" + zeroChar, "").Trim();
         }
         else
         {
            //strip the chars the reader returns back to the host
            strOut = response.Replace("\r\n" + zeroChar, "").Trim();
         }
         // Removes stray NULs anywhere, not just the ones after a line break.
         strOut = strOut.Replace("\0", "");

         return strOut;
      }

      /// <summary>
      /// Send string and  receive a response from reader
      /// </summary>
      /// <param name="data">A <see cref="System.String"/> containing the command to send to the reader</param>
      /// <param name="rawsend">Send without delimiters, inited prompt, etc.</param>
      public void Send(string data, bool rawsend)
      {
         string strTemp;
         if (mbConnected == false)
         {
            throw new Exception("Not connected");
         }
         if (rawsend)
         {
            if (data.EndsWith("\r\n"))
            {
               // Raw sends strip a trailing CRLF and add no prompt-suppress prefix.
               strTemp = (data.Substring(0, data.Length - 2));
            }
            else
            {
               strTemp = (data);
            }
         }
         else
         {
            if (data.EndsWith("\r\n"))
            {
               // Non-raw sends always get the char 1 prefix and exactly one trailing CRLF.
               strTemp = ((char)1).ToString() + data;
            }
            else
            {
               strTemp = ((char)1).ToString() + data + "\r\n";
            }
         }
         try
         {
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial)
            {
               mSerialCom.Send(strTemp);
            }
            else
            {
               mTelnetCom.Send(strTemp);
            }

            if (mbStateMonitoring)
            {
               // check if automode needs updating
               if ((strTemp.IndexOf("=") >= 0) ||
               (strTemp.ToUpper().IndexOf("REBOOT") >= 0) ||
               (strTemp.ToUpper().IndexOf("AUTOMODERESET") >= 0) ||
               (strTemp.ToUpper().IndexOf("FACTORYSETTINGS") >= 0))
                  lock (mQUpdateFlags.SyncRoot)
                  {
                     mQUpdateFlags.Enqueue(true);
                  }
            }

         }
         catch (Exception ex)
         {
            // Only the inner exception of the caught one is kept as the inner exception; its own
            // stack is reduced to its message.
            throw new Exception("Exception sending data: " + ex.Message, ex.InnerException);
         }
      }
      #endregion


      #region Serial Port Communications Methods

      /// <summary>
      /// This subroutine will open a communication port with
      /// the arguments currently defined as properties of the class.
      /// </summary>
      /// <param name="com">A <see cref="System.String"/> containing the com port to use.  Must
      /// contain ':' delimeter</param>
      public void OpenCOMport(string com)
      {
         // The port name always ends in ':'; the number is later read from the 4th character on,
         // so the name must look like "COMn".
         msComPort = (com.EndsWith(":") ? com : com + ":");

         // An open link is closed first so its handlers and port are released before the port
         // object is replaced.
         if (mbConnected)
         {
            Disconnect();
         }

         mReaderInfo.InterfaceType = ComInterface.enumSerial;

         if (mSerialCom != null)
         {
            // Handlers are detached from the old port object so it stops raising events into this
            // reader.
            mSerialCom.Connected -= new ConnectDelegate(mSerialCom_Connected);
            mSerialCom.Disconnected -= new DisconnectDelegate(mSerialCom_Disconnected);
            mSerialCom.DataReceived -= new DataDelegate(mSerialCom_DataReceived);
            mSerialCom.MessageReceived -= new MessageDelegate(mSerialCom_MessageReceived);
         }

         mSerialCom = new CAlienComPort();
         mSerialCom.BaudRate = miBaudRate;
         mSerialCom.PortName = msComPort;
         mSerialCom.Timeout = miComTimeout;
         mSerialCom.Open(SerialPort);

         // transfer port settings to member variables
         mReaderInfo.ComPort = Int32.Parse(msComPort.TrimEnd(':').Substring(3));

         mbConnected = true;

         // Connected is raised before port handlers are attached, so this call is the only notice
         // for this open.
         if (Connected != null) Connected();

         // Handlers are attached last so incoming data is not forwarded before the caller has been
         // told about the connection.
         mSerialCom.Connected += new ConnectDelegate(mSerialCom_Connected);
         mSerialCom.Disconnected += new DisconnectDelegate(mSerialCom_Disconnected);
         mSerialCom.DataReceived += new DataDelegate(mSerialCom_DataReceived);
         mSerialCom.MessageReceived += new MessageDelegate(mSerialCom_MessageReceived);


      }

      #endregion

      #region Network login and socket management methods

      public void ConnectAndLogin(string ipaddress, int iport, string username, string password)
      {
         InitOnNetwork(ipaddress, iport);
         // Login runs only after Connect reports exactly "Connected"; a failed login disconnects
         // before throwing.
         if (Connect() == "Connected")
         {
            // login to the reader.
            if (!Login(username, password))
            {
               Disconnect();
               throw new Exception("Login failed.  Disconnected.");
            }
         }
         else
         {
            throw new Exception("Connection failed.");
         }
      }

      /// <summary>
      /// Open a network connection.  The InitOnCom should have been called prior to
      /// attempting to connect.
      /// </summary>
      /// <returns>A string describing result of connection (e.g "Connected" or "Can't connect").</returns>
      public override string Connect()
      {
         string sResult = "";

         if (mbConnected)
         {
            return "Already connected";
         }
         try
         {
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial)
            {
               if (mSerialCom != null)
               {
                  mSerialCom.Connected -= new ConnectDelegate(mSerialCom_Connected);
                  mSerialCom.Disconnected -= new DisconnectDelegate(mSerialCom_Disconnected);
                  mSerialCom.DataReceived -= new DataDelegate(mSerialCom_DataReceived);
                  mSerialCom.MessageReceived -= new MessageDelegate(mSerialCom_MessageReceived);
               }

               mSerialCom = new CAlienComPort();
               mSerialCom.BaudRate = miBaudRate;
               mSerialCom.PortName = msComPort;
               mSerialCom.Timeout = miComTimeout;
               mSerialCom.Open(SerialPort);

               // transfer port settings to member variables
               mReaderInfo.ComPort = Int32.Parse(msComPort.TrimEnd(':').Substring(3));

               // A bare newline wakes the reader's command line before the first query.
               mSerialCom.Send("\n");
               Thread.Sleep(10);
               // make sure we get a prompt back
               // there is a potential race condition here between the serial com
               // and message event handlers, so we need a special lock while receiving the port
               bool wasAutomode = false;
               bool wasNotifyMode = false;
               // Set early so SendReceive, which refuses when not connected, can be used to probe
               // the reader.
               mbConnected = true;
               try
               {
                  sResult = SendReceive("Get AutoMode\r\n", false);
                  if (sResult.ToUpper().Trim() == "ON")
                  {
                     wasAutomode = true;
                     // Auto and notify modes are turned off during the probe so their unsolicited
                     // output does not mix into the replies; they are restored below.
                     Send("Set AutoMode = Off\r\n", false);
                  }
                  sResult = SendReceive("Get NotifyMode\r\n", false);
                  if (sResult.ToUpper().Trim() == "ON")
                  {
                     wasNotifyMode = true;
                     Send("Set NotifyMode = Off\r\n", false);
                  }
               }
               catch (Exception ex)
               {
                  mbConnected = false;
                  sResult = ex.Message;
               }
               // Clears any output left by the mode changes before the name query.
               mSerialCom.Purge();

               // The probe goes straight to the port, bypassing SendReceive and its busy flag.
               string strResponse = mSerialCom.TransactSync((char)1 + "Get Readername\r\n");

               if (mbConnected)
               {
                  if (wasAutomode)
                  {
                     // Send itself adds the char 1 prefix.
                     Send("Set AutoMode = On\r\n", false);
                     Thread.Sleep(5);
                  }
                  if (wasNotifyMode)
                  {
                     Send("Set NotifyMode = On\r\n", false);
                     Thread.Sleep(10);
                  }

                  // A reply with '=' ("ReaderName = ...") is taken as proof a reader is answering;
                  // anything else closes the port.
                  int i = strResponse.IndexOf("=");
                  if (i >= 0)
                  {
                     sResult = "Connected";
                     if (Connected != null) Connected();
                     // start the monitor thread after everything is buttoned down
                     mSerialCom.Connected += new ConnectDelegate(mSerialCom_Connected);
                     mSerialCom.Disconnected += new DisconnectDelegate(mSerialCom_Disconnected);
                     mSerialCom.DataReceived += new DataDelegate(mSerialCom_DataReceived);
                     mSerialCom.MessageReceived += new MessageDelegate(mSerialCom_MessageReceived);
                  }
                  else
                  {
                     mbConnected = false;
                     mSerialCom.Close();
                     return "Can't connect";
                  }
               }
               else
               {
                  // The mode query failed: the port is released and its error returned.
                  mSerialCom.Close(true);
               }
            }
            else
            {
               // telnet com 
               if (mTelnetCom != null)
               {
                  mTelnetCom.DataReceived -= new DataDelegate(mTelnetCom_DataReceived);
                  mTelnetCom.MessageReceived -= new MessageDelegate(mTelnetCom_MessageReceived);
                  mTelnetCom.Disconnected -= new DisconnectDelegate(mTelnetCom_Disconnected);
                  // The old telnet object is detached and disposed before a new one is created, so
                  // only one socket raises events.
                  mTelnetCom.Dispose();
               }

               mTelnetCom = new CTelnetCom();
               mTelnetCom.QuitOnFailure = mbQuitOnSocketFailure;
               mTelnetCom.Open(mReaderInfo.IPAddress, mReaderInfo.TelnetPort);

               mbConnected = mTelnetCom.IsConnected;
               if (mbConnected)
               {
                  sResult = "Connected";
                  // Optional pause (ConnectionTime, default 0 ms) for the server to settle before
                  // events flow.
                  Thread.Sleep(miConnectionTime);
                  if (Connected != null)
                     Connected();
                  // after the dust settles, start listening
                  mTelnetCom.DataReceived += new DataDelegate(mTelnetCom_DataReceived);
                  mTelnetCom.MessageReceived += new MessageDelegate(mTelnetCom_MessageReceived);
                  mTelnetCom.Disconnected += new DisconnectDelegate(mTelnetCom_Disconnected);
               }
               else
               {
                  sResult = "Can't connect";
                  mbConnected = false;
               }
            }
         }
         catch (Exception ex)
         {
            // Only serial ports are closed here; a telnet object left by a failed open stays until
            // the next Connect or Dispose.
            if (mSerialCom != null && mSerialCom.IsConnected)
               mSerialCom.Close();


            // clean up and get out
            mbConnected = false;
            sResult = "Alien caught exception: " + ex.Message;
         }

         // if user requested monitoring, then kick it off now
         if (mbConnected && mbStateMonitoring)
         {
            // The timer starts only for a live connection with monitoring switched on.
            mTimer.Start();
         }

         return sResult;
      }

      /// <summary>
      /// Good-bye.
      /// </summary>
      /// <returns>A string containing the result of closing the connection to the reader.</returns>
      public override string Disconnect()
      {
         if (!mbConnected)
         {
            return "Not connected";
         }

         // stop the flow of updates or the state will change
         // when we don't want it to
         ReaderStateMonitoring = false;

         string sResult = "";

         try
         {
            // With a serial interface but no port object this falls into the telnet branch.
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial && mSerialCom != null)
            {
               mSerialCom.Connected -= new ConnectDelegate(mSerialCom_Connected);
               mSerialCom.Disconnected -= new DisconnectDelegate(mSerialCom_Disconnected);
               mSerialCom.DataReceived -= new DataDelegate(mSerialCom_DataReceived);
               mSerialCom.MessageReceived -= new MessageDelegate(mSerialCom_MessageReceived);

               mSerialCom.Close();
            }
            else
            {
               mTelnetCom.DataReceived -= new DataDelegate(mTelnetCom_DataReceived);
               mTelnetCom.MessageReceived -= new MessageDelegate(mTelnetCom_MessageReceived);
               mTelnetCom.Disconnected -= new DisconnectDelegate(mTelnetCom_Disconnected);
               // if we are doing a system quit set so that the reader doesn't send us back the message
               mTelnetCom.SilentBye = true;
               mTelnetCom.Close();
               mTelnetCom.SilentBye = false;
            }
         }
         catch (Exception ex)
         {
            sResult = "Alien caught exception: " + ex.Message;
         }

         // State is cleared and Disconnected raised even when closing threw.
         mbConnected = false;
         if (Disconnected != null)
         {
            Disconnected("Disconnected by client");
         }
         return sResult;
      }

      /// <summary>
      /// Login to a reader if the reader firmware supports authentication
      /// </summary>
      /// <param name="username">Username as configured on the reader</param>
      /// <param name="password">Password as configured on the reader</param>
      /// <returns>True for successful login.</returns>
      public bool Login(string username, string password)
      {
         if (!mbConnected)
         {
            return false;
         }

         string sRes = "";
         if (mReaderInfo.InterfaceType == ComInterface.enumTCPIP)
         {
            // Listening is paused during login so the credential replies come back through
            // SendReceive rather than as events.
            mTelnetCom.StopListen();
            sRes = SendReceive(username, false);
            sRes += SendReceive(password, false);

            // On a rejected login the listener is left stopped and Disconnected is raised, but the
            // socket stays open for the caller to close.
            if (sRes.IndexOf("Invalid Username and/or Password") != -1)
            {
               if (Disconnected != null)
               {
                  Disconnected(sRes);
               }
               return false;
            }
            mTelnetCom.StartListen();

            return true;
         }
         // Serial links need no login, so they always report success.
         return true;
      }

      #endregion


      #region General Utility Methods

      /// <summary>
      /// Drain any responses the reader has sent--eg messages
      /// </summary>
      public string ClearCommBuffer()
      {
         string sRes = "";
         if (mReaderInfo.InterfaceType == ComInterface.enumTCPIP)
         {
            // On telnet the drained text is returned; on serial it is discarded and "OK" returned.
            sRes = mTelnetCom.CleanBuffer();
         }
         else
         {
            if (mSerialCom != null)
               mSerialCom.Purge();
            sRes = "OK";
         }
         return sRes;
      }

      /// <summary>
      /// Save the reader state to non-volatile memory
      /// </summary>
      public string SaveSettings()
      {
         return SendReceive("Save", false);
      }

      /// <summary>
      /// Take over the settings from a ReaderSettings (IReaderInfo) object.
      /// </summary>
      /// <param name="readerInfo">The reader settings object</param>
      public void WriteSettings([In] IReaderInfo readerInfo)
      {
         ReaderSettings = (ReaderInfo)readerInfo;
      }

      /// <summary>
      /// Open the interface to the reader on the serial port
      /// </summary>
      public void InitOnCom()
      {
         if (mbConnected)
         {
            Disconnect();
         }
         mReaderInfo.InterfaceType = ComInterface.enumSerial;
         mbConnected = false;
      }

      /// <summary>
      /// Open the interface to the reader on the serial port
      /// </summary>
      /// <param name="portnum">A number corresponding to a COM port (e.g. if the port is COM1, use 1)</param>
      public void InitOnCom(int portnum)
      {
         if (mbConnected)
         {
            Disconnect();
         }
         mReaderInfo.ComPort = portnum;
         msComPort = "COM" + portnum.ToString() + ":";
         mReaderInfo.InterfaceType = ComInterface.enumSerial;
         mbConnected = false;
      }

      /// <summary>
      /// Open the interface to the reader on a network
      /// </summary>
      /// <param name="ipaddress">The IP address used to access the reader.</param>
      /// <param name="iport">The IP port used to access the reader.</param>
      public void InitOnNetwork(string ipaddress, int iport)
      {
         if (mbConnected)
         {
            Disconnect();
         }
         mReaderInfo.IPAddress = ipaddress;
         mReaderInfo.TelnetPort = iport;
         mReaderInfo.InterfaceType = ComInterface.enumTCPIP;
         mbConnected = false;
      }

      /// <summary>
      /// Start listening for events
      /// </summary>
      public void StartListen()
      {
         if (mReaderInfo.InterfaceType == ComInterface.enumTCPIP)
         {
            mTelnetCom.StartListen();
         }
      }

      /// <summary>
      /// Stop listening for events
      /// </summary>
      public void StopListen()
      {
         if (mReaderInfo.InterfaceType == ComInterface.enumTCPIP)
         {
            mTelnetCom.StopListen();
         }
      }

      /// <summary>
      /// The reader's help menu.
      /// </summary>
      /// <returns>A string containing the reader's help menu.</returns>
      public string Help()
      {
         return SendReceive("Help", false);
      }

      /// <summary>
      /// Return the reader to its factory settings.
      /// </summary>
      /// <returns>A string containing the result of the command.</returns>
      public string FactorySettings()
      {
         int savedTimeout = ComTimeOutInterval;
         // Factory reset can take far longer than a normal reply, so the timeout is raised to
         // 20000 ms for this call and then restored.
         ComTimeOutInterval = 20000;
         string sres;
         try
         {
            sres = SendReceive("FactorySettings", false);
         }
         finally
         {
            // Restored also when SendReceive throws.
            ComTimeOutInterval = savedTimeout;
         }
         return sres;
      }

      /// <summary>
      /// Ping web address
      /// </summary>
      /// <param name="saddress">The address (IP or web website name).</param>
      /// <returns>The reader's response</returns>
      public string Ping(string saddress)
      {
         return SendReceive("Ping " + saddress.Trim(), false);
      }

      /// <summary>
      /// Textual format tag list parse
      /// </summary>
      /// <param name="sTagList">The tag list text</param>
      /// <param name="aTagList">The parsed tags</param>
      /// <returns>True if successful</returns>
      public bool ParseTagList(string sTagList, out ITagInfo[] aTagList)
      {
         aTagList = null;
         // Each parse first asks the reader its current list format and refuses text that does not
         // match it.
         if (SendReceive("Get TagListFormat", false).IndexOf("Text") == -1)
            return false;

         TagInfo[] ti;
         // A parse that finds no tags returns false with aTagList still null.
         if (AlienUtils.ParseTextTagList(sTagList, out ti) > 0)
         {
            aTagList = new ITagInfo[ti.Length];
            for (int i = 0; i < ti.Length; i++)
               aTagList[i] = new TagInfo(ti[i]);
            return true;
         }
         else
            return false;
      }

      /// <summary>
      /// XML format tag list parse
      /// </summary>
      /// <param name="data">The tag list XML</param>
      /// <param name="aTagList">The parsed tags</param>
      /// <param name="bAppendList">Not used</param>
      /// <returns>True if successful</returns>
      public bool ParseXMLTagList(string data, out ITagInfo[] aTagList, bool bAppendList)
      {
         aTagList = null;
         if (SendReceive("Get TagListFormat", false).IndexOf("XML") == -1)
            return false;

         TagInfo[] ti;
         if (AlienUtils.ParseXMLTagList(data, out ti) > 0)
         {
            aTagList = new ITagInfo[ti.Length];
            for (int i = 0; i < ti.Length; i++)
               aTagList[i] = new TagInfo(ti[i]);
            return true;
         }
         else
            return false;
      }

      /// <summary>
      /// Trigger the autmode to start
      /// </summary>
      /// <returns>The reader's response</returns>
      public string AutoModeTriggerNow()
      {
         return SendReceive("AutoModeTriggerNow", false);
      }

      /// <summary>
      /// Reset the auto mode
      /// </summary>
      public void AutoModeReset()
      {
         SendReceive("AutoModeReset", false);
      }

      /// <summary>
      /// Notify now
      /// </summary>
      public void NotifyNow()
      {
         SendReceive("NotifyNow", false);
      }
      #endregion


      #region Public variables (as properties)

      public string Function
      {
         get { return SendReceive("Get Function", false); }
         set { SendReceive("Set Function = " + value, false); }
      }
      public string Info
      {
         get { return SendReceive("I", false); }
      }
      public string UserName
      {
         get { return SendReceive("Get UserName", false); }
         set { SendReceive("Set UserName=" + value, false); }
      }

      public string Password
      {
         get { return SendReceive("Get Password", false); }
         set { SendReceive("Set Password=" + value, false); }
      }
      public string Antenna
      {
         get { return SendReceive("Get Antenna", false); }
         set { SendReceive("Set Antenna=" + value, false); }
      }
      public int MaxAntenna
      {
         // Int32.Parse throws when the reply is not a plain number, e.g. an empty reply after
         // "Bye!".
         get { return Int32.Parse(SendReceive("Get MaxAntenna", false)); }
      }
      public string AntennaSequence
      {
         get { return SendReceive("Get AntennaSequence", false); }
         set { SendReceive("Set AntennaSequence=" + value, false); }
      }
      public string ProgAntenna
      {
         get { return SendReceive("Get Antenna", false); }
         set { SendReceive("Set Antenna=" + value, false); }
      }
      public string DHCP
      {
         get { return SendReceive("Get DHCP", false); }
         set { SendReceive("Set DHCP=" + value, false); }
      }
      public string IPAddress
      {
         get { return SendReceive("Get IPAddress", false); }
         set { SendReceive("Set IPAddress=" + value, false); }
      }
      public string Gateway
      {
         get { return SendReceive("Get Gateway", false); }
         set { SendReceive("Set Gateway=" + value, false); }
      }
      public string Netmask
      {
         get { return SendReceive("Get Netmask", false); }
         set { SendReceive("Set Netmask=" + value, false); }
      }
      public string DNS
      {
         get { return SendReceive("Get DNS", false); }
         set { SendReceive("Set DNS=" + value, false); }
      }
      public string MACAddress
      {
         get { return SendReceive("Get MACAddress", false); }
      }
      public string NetworkTimeout
      {
         get { return SendReceive("Get NetworkTimeout", false); }
         set { SendReceive("Set NetworkTimeout=" + value, false); }
      }
      public string CommandPort
      {
         get { return SendReceive("Get CommandPort", false); }
         set { SendReceive("Set CommandPort=" + value, false); }
      }
      public string UpgradeIPAddress
      {
         get { return SendReceive("Get UpgradeIPAddress", false); }
         set { SendReceive("Set UpgradeIPAddress=" + value, false); }
      }
      public int UpgradePort
      {
         get { return Int32.Parse(SendReceive("Get UpgradePort", false)); }
         set { SendReceive("Set UpgradePort=" + value.ToString(), false); }
      }
      public string NetworkUpgrade
      {
         get { return SendReceive("Get NetworkUpgrade", false); }
         set { SendReceive("Set NetworkUpgrade=" + value, false); }
      }
      public string HeartbeatPort
      {
         get { return SendReceive("Get HeartbeatPort", false); }
         set { SendReceive("Set HeartbeatPort=" + value, false); }
      }
      public string HeartbeatTime
      {
         get { return SendReceive("Get HeartbeatTime", false); }
         set { SendReceive("Set HeartbeatTime=" + value, false); }
      }
      public string HeartbeatAddress
      {
         get { return SendReceive("Get HeartbeatAddress", false); }
         set { SendReceive("Set HeartbeatAddress=" + value, false); }
      }
      public string TimeServer
      {
         get { return SendReceive("Get TimeServer", false); }
         set { SendReceive("Set TimeServer=" + value, false); }
      }
      public string TimeZone
      {
         get { return SendReceive("Get TimeZone", false); }
         set { SendReceive("Set TimeZone=" + value, false); }
      }
      public string ExternalOutput
      {
         get { return SendReceive("Get ExternalOutput", false); }
         set { SendReceive("Set ExternalOutput=" + value, false); }
      }
      public string ExternalInput
      {
         get { return SendReceive("Get ExternalInput", false); }
      }
      public int InitExternalOutput
      {
         get { return Int32.Parse(SendReceive("Get InitExternalOutput", false)); }
         set { SendReceive("Set InitExternalOutput=" + value.ToString(), false); }
      }
      public string InvertExternalInput
      {
         get { return SendReceive("Get InvertExternalInput", false); }
         set { SendReceive("Set InvertExternalInput=" + value, false); }
      }
      public string InvertExternalOutput
      {
         get { return SendReceive("Get InvertExternalOutput", false); }
         set { SendReceive("Set InvertExternalOutput=" + value, false); }
      }
      public string ClearTagList()
      {
         // The local accumulated list is cleared before the reader's list, even if the reader
         // command then fails.
         mAccumulatedTagList.Clear();
         return SendReceive("Clear TagList", false);
      }
      public string TagList
      {
         get
         {
            string tagList = SendReceive("Get TagList", false);
            // When accumulation is on, each read also adds its parsed tags to the local list; the
            // raw text is returned either way.
            if (mbAccumulateTags)
            {
               // add the these tags to the accumulated tag list
               TagInfo[] taglist;
               AlienUtils.ParseTagList(tagList, out taglist);
               if ((null != taglist) && taglist.Length > 0)
                  mAccumulatedTagList.AddTags(taglist);
            }
            return tagList;
         }
      }
      public string TagListCustomFormat
      {
         get { return SendReceive("Get TagListCustomFormat", false); }
         set { SendReceive("Set TagListCustomFormat=" + value, false); }
      }
      public string TagListAntennaCombine
      {
         get
         {
            string s = SendReceive("Get TagListAntennaCombine", false);
            // Only exact "on" or "off" updates the local combine flag; any other reply leaves it
            // unchanged.
            if (s.ToLower() == "on")
               mAccumulatedTagList.AntennaCombine = true;
            else if (s.ToLower() == "off")
               mAccumulatedTagList.AntennaCombine = false;
            return s;
         }
         set
         {
            SendReceive("Set TagListAntennaCombine=" + value, false);
            if (value.ToLower().Trim() == "on")
               mAccumulatedTagList.AntennaCombine = true;
            else if (value.ToLower().Trim() == "off")
               mAccumulatedTagList.AntennaCombine = false;
         }
      }
      public string AutoMode
      {
         get { return SendReceive("Get AutoMode", false); }
         set { SendReceive("Set AutoMode=" + value, false); }
      }
      public string AutoWaitOutput
      {
         get { return SendReceive("Get AutoWaitOutput", false); }
         set { SendReceive("Set AutoWaitOutput=" + value, false); }
      }
      public string AutoStartTrigger
      {
         get { return SendReceive("Get AutoStartTrigger", false); }
         set { SendReceive("Set AutoStartTrigger=" + value, false); }
      }
      public string AutoWorkOutput
      {
         get { return SendReceive("Get AutoWorkOutput", false); }
         set { SendReceive("Set AutoWorkOutput=" + value, false); }
      }
      public string AutoAction
      {
         get { return SendReceive("Get AutoAction", false); }
         set { SendReceive("Set AutoAction=" + value, false); }
      }
      public string AutoStopTrigger
      {
         get { return SendReceive("Get AutoStopTrigger", false); }
         set { SendReceive("Set AutoStopTrigger=" + value, false); }
      }
      public string AutoStopTimer
      {
         get { return SendReceive("Get AutoStopTimer", false); }
         set { SendReceive("Set AutoStopTimer=" + value, false); }
      }
      public string AutoTruePause
      {
         get { return SendReceive("Get AutoTruePause", false); }
         set { SendReceive("Set AutoTruePause=" + value, false); }
      }
      public string AutoTrueOutput
      {
         get { return SendReceive("Get AutoTrueOutput", false); }
         set { SendReceive("Set AutoTrueOutput=" + value, false); }
      }
      public string AutoFalsePause
      {
         get { return SendReceive("Get AutoFalsePause", false); }
         set { SendReceive("Set AutoFalsePause=" + value, false); }
      }
      public string AutoFalseOutput
      {
         get { return SendReceive("Get AutoFalseOutput", false); }
         set { SendReceive("Set AutoFalseOutput=" + value, false); }
      }
      public string AutoModeStatus
      {
         get { return SendReceive("Get AutoModeStatus", false); }
      }
      public string NotifyMode
      {
         get { return SendReceive("Get NotifyMode", false); }
         set { SendReceive("Set NotifyMode=" + value, false); }
      }
      public string NotifyFormat
      {
         get { return SendReceive("Get NotifyFormat", false); }
         set { SendReceive("Set NotifyFormat=" + value, false); }
      }
      public string NotifyTime
      {
         get { return SendReceive("Get NotifyTime", false); }
         set { SendReceive("Set NotifyTime=" + value, false); }
      }
      public string NotifyHeader
      {
         get { return SendReceive("Get NotifyHeader", false); }
         set { SendReceive("Set NotifyHeader=" + value, false); }
      }
      public string NotifyAddress
      {
         get { return SendReceive("Get NotifyAddress", false); }
         set { SendReceive("Set NotifyAddress=" + value, false); }
      }
      public string NotifyTrigger
      {
         get { return SendReceive("Get NotifyTrigger", false); }
         set { SendReceive("Set NotifyTrigger=" + value, false); }
      }
      public string NotifyKeepAliveTime
      {
         get { return SendReceive("Get NotifyKeepAliveTime", false); }
         set { SendReceive("Set NotifyKeepAliveTime=" + value, false); }
      }
      public int NotifyRetryCount
      {
         get { return Int32.Parse(SendReceive("Get NotifyRetryCount", false)); }
         set { SendReceive("Set NotifyRetryCount=" + value.ToString(), false); }
      }
      public int NotifyRetryPause
      {
         get { return Int32.Parse(SendReceive("Get NotifyRetryPause", false)); }
         set { SendReceive("Set NotifyRetryPause=" + value.ToString(), false); }
      }
      public string MailServer
      {
         get { return SendReceive("Get MailServer", false); }
         set { SendReceive("Set MailServer=" + value, false); }
      }
      public string MailFrom
      {
         get { return SendReceive("Get MailFrom", false); }
         set { SendReceive("Set MailFrom=" + value, false); }
      }
      public string ProgramPassCode
      {
         get { return SendReceive("Get ProgramPassCode", false); }
         set { SendReceive("Set ProgramPassCode=" + value, false); }
      }
      public string ProgramID
      {
         get { return SendReceive("Get ProgramID", false); }
         set { SendReceive("Set ProgramID=" + value, false); }
      }
      public string ProgIncrementOnFail
      {
         get { return SendReceive("Get ProgIncrementOnFail", false); }
         set { SendReceive("Set ProgIncrementOnFail=" + value, false); }
      }
      public int ProgSuccessFormat
      {
         get { return Int32.Parse(SendReceive("Get ProgSuccessFormat", false)); }
         set { SendReceive("Set ProgSuccessFormat=" + value.ToString(), false); }
      }
      public int HeartbeatCount
      {
         get { return Int32.Parse(SendReceive("Get HeartbeatCount", false)); }
         set { SendReceive("Set HeartbeatCount=" + value.ToString(), false); }
      }
      public int AutoStartPause
      {
         get { return Int32.Parse(SendReceive("Get AutoStartPause", false)); }
         set { SendReceive("Set AutoStartPause=" + value.ToString(), false); }
      }
      /// <summary>
      /// The ReaderInfo object associated with the reader.
      /// </summary>
      public ReaderInfo ReaderSettings
      {
         get
         {
            return mReaderInfo;
         }
         set
         {
            mReaderInfo = value;
            // Replacing the settings rebuilds the port name from its number, e.g. 2 gives "COM2:".
            SerialPort = "COM" + mReaderInfo.ComPort.ToString() + ":";
         }
      }

      public bool IsListening
      {
         get
         {
            // Throws while no telnet object exists, e.g. before the first network connect.
            return mTelnetCom.IsListening;
         }
      }

      public Hashtable ReaderState
      {
         get
         {
            return mReaderState.StateHashtable;
         }
      }

      public bool ReaderStateMonitoring
      {
         get
         {
            return mbStateMonitoring;
         }
         set
         {
            mbStateMonitoring = value;
            // The timer runs exactly while monitoring is on.
            mTimer.Enabled = mbStateMonitoring;
         }
      }

      public int ReaderStateUpdateInterval
      {
         get
         {
            // Stored in milliseconds but exposed in whole seconds; 1500 ms reads back as 1.
            return miUpdateInterval / 1000;
         }

         set
         {
            miUpdateInterval = value * 1000;
            mTimer.Interval = miUpdateInterval;
         }
      }

      /// <summary>
      /// Busy wait time for consecutive Sends
      /// Default value is 100 msecs.  We may need to 
      /// increase this for asynch transports
      /// </summary>
      public int TimeWaitWhenBusy
      {
         get
         {
            return miTimeWaitWhenBusy;
         }
         set
         {
            miTimeWaitWhenBusy = value;
         }
      }

      public int RetriesWhenBusy
      {
         get
         {
            return miRetriesWhenBusy;
         }
         set
         {
            miRetriesWhenBusy = value;
         }
      }

      /// <summary>
      /// Set/get the com timeout
      /// </summary>
      public int ComTimeOutInterval
      {
         get
         {
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial)
            {
               return miComTimeout;
            }
            else
               return mTelnetCom.Timeout;
         }
         set
         {
            if (mReaderInfo.InterfaceType == ComInterface.enumSerial)
            {
               if (mSerialCom != null)
                  mSerialCom.Timeout = value;
               miComTimeout = value;
            }
            else
               mTelnetCom.Timeout = value;
         }
      }

      /// <summary>
      /// Time delay of X msec after socket opens.
      /// The server detection algorithm is suboptimal.
      /// </summary>
      public int ConnectionTime
      {
         get
         {
            return miConnectionTime;
         }
         set
         {
            miConnectionTime = value;
         }
      }

      /// <summary>
      /// The *current* serial port
      /// </summary>
      public override string SerialPort
      {
         get
         {
            return msComPort;
         }

         set
         {
            if (!value.EndsWith(":"))
            {
               msComPort = value + ":";
            }
            else
            {
               msComPort = value;
            }

            mReaderInfo.ComPort = Int32.Parse(msComPort.TrimEnd(':').Substring(3));
         }
      }

      /// <summary>
      /// Set true to break the socket connection if there is a failure, when a failure occurs
      /// StopListen, ClearCommBuffer and Notification are not possible, Send should be made
      /// to try to reopen.
      /// </summary>
      public bool QuitOnSocketFailure
      {
         get
         {
            // Once a telnet object exists its value wins; the field only holds the setting until
            // one is created.
            if (mTelnetCom != null)
               return mTelnetCom.QuitOnFailure;
            else
               return mbQuitOnSocketFailure;
         }
         set
         {
            mbQuitOnSocketFailure = value;
            if (mTelnetCom != null)
               mTelnetCom.QuitOnFailure = value;
         }
      }

      public bool ForceUpdates
      {
         get
         {
            return mbForceUpdates;
         }
         set
         {
            mbForceUpdates = value;
         }
      }

      #endregion

      private void mTimer_Elapsed(object sender, ElapsedEventArgs e)
      {
         // Skips a tick that fires while the previous one is still working, so queries never
         // overlap.
         if (mbInsideElapsed)
            return;

         if (!mbConnected)
         {
            // kill the monitoring
            ReaderStateMonitoring = false;
         }


         mbInsideElapsed = true;

         if (mTimer != null)
         {
            // The timer is stopped during the query and restarted only when monitoring is still on
            // and the object is not being disposed.
            mTimer.Stop();

            // check if an update is needed:
            lock (mQUpdateFlags.SyncRoot)
            {
               // The queue holds pending refresh requests; one "i" query serves one request, and
               // it is dequeued only when the query succeeds, so a failure retries on the next
               // tick.
               if (mQUpdateFlags.Count > 0)
               {
                  Hashtable hStateHash;

                  // A user command in progress defers the refresh to a later tick rather than
                  // waiting.
                  if (!mbInSendReceive)
                  {
                     try
                     {
                        string sres = SendReceive("i", false);
                        mReaderState.StateHashtable = AlienUtils.ParseReaderState(sres);
                        mQUpdateFlags.Dequeue();
                     }
                     catch (Exception)
                     {
                        // stop handler from crashing on exceptions
                        mReaderState.StateHashtable = null;
                     }

                     hStateHash = mReaderState.StateHashtable;
                     if (ReaderStateChanged != null)
                     {
                        ReaderStateChanged(hStateHash);
                     }
                  }


               }
            }//lock

            if (!mbDisposing && mbStateMonitoring)
            {
               mTimer.Start();
            }

         }


         mbInsideElapsed = false;
      }//mTimer_Elapsed
   }//clsReader
}
