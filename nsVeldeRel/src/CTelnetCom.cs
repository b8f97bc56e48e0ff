using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;	// For the worker thread

namespace nsVeldeRel
{
	/// <summary>
	/// Class to connect to UHF Readers using the Telnet protocol over TCP/IP.
	/// </summary>
	/// <seealso cref="CBaseConnectionToReader"/>
	internal class CTelnetCom : nsVeldeRel.CBaseConnectionToReader
	{
		private Socket mSock = null;
		private WorkerThread mWorkerThread = null;

		internal bool IsListening
		{
			get
			{
				// Throws NullReferenceException until Open() has created the worker thread.
				return (mWorkerThread.AsyncRead);
			}
		}
		private System.EventArgs args=new System.EventArgs();
		/// <summary>
		/// When true the disconnected event from the worker thread is not sent out.
		/// </summary>
		internal bool SilentBye
		{
			get
			{
				return mbSilent;
			}
			set
			{
				mbSilent = value;
			}
		}


		private string msIPAddress = "";
		internal string IPAddress
		{
			get
			{
				return msIPAddress;
			}
			set
			{
				msIPAddress = value;
			}
		}

		private int miPort = 23;
		internal int Port
		{
			get
			{
				return miPort;
			}
			set
			{
				miPort = value;
			}
		}


		// Boolean variables
		private bool mbConnected = false;
		private int mTimeoutInterval = 4000; // mSec
		private volatile bool mbSilent = false;
		private volatile bool mbSync = false;

		private volatile bool mbQuitOnFailure = false;

		/// <summary>
		/// Gets and sets the bool variable that is passed on to the worker thread
		/// to decide whether it quits on failure.
		/// </summary>
		internal bool QuitOnFailure
		{
			get
			{
				// Before Open() there is no worker thread, so the stored value is returned; after
				// Open() the worker thread's value is returned.
				if (mWorkerThread != null)
				{
					return(mWorkerThread.QuitOnFailure);
				}
				else
				{
					return(mbQuitOnFailure);
				} // end if else 
			}
			set
			{
				// The value is kept here as well so that the next worker thread created by Open()
				// starts with it.
				mbQuitOnFailure = value;
				if (mWorkerThread != null)
				{
					mWorkerThread.QuitOnFailure = value;
				}// end if
			}
		}
		// Add new delegate type and events
		internal override event ConnectDelegate Connected;
		internal override event DisconnectDelegate Disconnected;
		internal override event MessageDelegate MessageReceived;
		internal override event DataDelegate DataReceived;

		// CTelnetCom Contructor
		internal CTelnetCom()
		{
		}

		internal override bool IsConnected
		{
			get
			{
				return mbConnected;
			}
			set
			{
				mbConnected = value;
			}
		}

		internal override int Timeout
		{
			get
			{
				return mTimeoutInterval;
			}
			set
			{
				mTimeoutInterval = value;
			}
		}

		internal override string ClassName
		{
			get
			{
				return "CTelnetCom";
			}
		}

		/// <summary>
		/// Any previously set connected state is cleared even when SilentBye suppresses the event.
		/// </summary>
		private void mWorkerThread_Disconnected(string msg)
		{
			// Listen for disconnected message from the worker thread
			mbConnected = false;
			if (SilentBye)
			{
				return;
			}
			if (Disconnected != null)
			{
				Disconnected(msg);
			}// end if			
		}

		private void mWorkerThread_MessageReceived(string msg)
		{
			// Listen for messages from the worker thread
			if (MessageReceived != null)
			{
				MessageReceived(msg);
			}
		}

		private void mWorkerThread_DataReceived(string data)
		{
			// Listen for data received from the worker thread
			if (DataReceived != null)
			{
				DataReceived(data);
			}
		}


		/// <summary>
		/// Default function to open a connection using the IPAddress and Port member variables.
		/// Use the other version of the Open function to specify the address and port.
		/// </summary>
		/// <returns>
		/// -1 if there is an error opening a connection.
		/// 0 if no errors and the connection has been opened.
		/// </returns>
		/// <seealso cref="Open(string,int)"/>
		internal override int Open()
		{
			if (msIPAddress.Length > 0)
			{
				return(Open(msIPAddress, miPort));
			}
			else
			{
				throw (new Exception("Can't connect: IPAddress is not set."));
			}
		}// end Open()

		/// <summary>
		/// Try to open a connection to the reader at the address and port specified.
		/// Once the connection is open the mWorkerThread thread is created and
		/// also started at this time.
		/// </summary>
		/// <param name="saddress">A valid IP Address.</param>
		/// <param name="iport">A valid port number.</param>
		/// <returns>
		/// -1 if no connection is open.
		/// 0 if no errors and the connection is open.
		/// </returns>
		/// <seealso cref="Open()"/>
		internal int Open(string saddress, int iport)
		{
			int iResults=0;
			try
			{
				// Any earlier worker thread and socket are torn down first, so Open() can be
				// called again on a live instance without leaking a reader thread.
				if (mWorkerThread != null)
				{
					mWorkerThread.Kill();
					System.Threading.Thread.Sleep(100);
					mWorkerThread = null;
				}
				if (mSock != null)
				{
					if (mSock.Connected)
					{
						mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
					}
					mSock.Close();
					mSock=null;
				}
				mbConnected = false;

				#region open telnet connection
				if (mWorkerThread != null)
				{
					mWorkerThread = null;
				}
				mWorkerThread = new WorkerThread();
				// The new worker thread takes the QuitOnFailure value that was set before it
				// existed.
				mWorkerThread.QuitOnFailure = mbQuitOnFailure;
				mWorkerThread.MessageReceived += new MessageDelegate(mWorkerThread_MessageReceived);
				mWorkerThread.DataReceived += new DataDelegate(mWorkerThread_DataReceived);
				mWorkerThread.Disconnected += new DisconnectDelegate(mWorkerThread_Disconnected);

				IPEndPoint rEndPoint = new IPEndPoint(System.Net.IPAddress.Parse(saddress), iport);
				mSock = new System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
				// NoDelay turns off Nagle batching, so short command lines go out at once instead
				// of waiting to be coalesced.
				mSock.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Tcp, System.Net.Sockets.SocketOptionName.NoDelay, 1);
				mWorkerThread.SockObj = mSock;
				ThreadStart start = new ThreadStart(mWorkerThread.Run);	
				Thread Threadobj = new Thread(start);
				Threadobj.Name = "Zorvex TCP Client Thread";
				// BeginConnect with a wait handle gives a 5000 ms connect limit, which is separate
				// from Timeout (default 4000 ms), since a blocking Connect has no timeout of its
				// own.
				IAsyncResult ar = mSock.BeginConnect(rEndPoint, null, null);
				if (!ar.AsyncWaitHandle.WaitOne(5000, false))
				{
					// timeout connecting to the reader
					throw (new Exception("Timeout connecting to the reader"));
				}
				mSock.EndConnect(ar);
				// The reader thread starts only after EndConnect succeeds, so it never reads from
				// a socket that is not yet connected.
				Threadobj.Start();
				System.Threading.Thread.Sleep(1);
				mbConnected = mSock.Connected;
				if (mbConnected)
				{
					// generate connected event
					if (Connected != null)
					{
						// Connected fires before AsyncRead is enabled, so handlers may run a
						// synchronous exchange before async reading takes over.
						Connected();
					}
					mWorkerThread.AsyncRead = true;
				}
				else
				{
					iResults = -1;
				}
				#endregion	// open telnet connection
			} // try
			catch(Exception)
			{
				// A failed open releases its socket, so it reports no connection.
				if (mSock != null)
					mSock.Close();
			}
			finally
			{
				if (mSock != null)
				{
					// The result comes from the socket's real state, so an exception after the
					// connect cannot report 0 on a dead link.
					mbConnected = mSock.Connected;
				}
				if (mbConnected == false)
				{
					iResults=-1;
				}
			}
			return (iResults);
		} // end Open

		/// <summary>
		/// Given a username and password try to login to the reader.
		/// </summary>
		/// <param name="username">Username as set in the reader.</param>
		/// <param name="password">Password set on the reader.</param>
		/// <returns>
		/// false if not connected, entered the wrong password or the username and password are null.
		/// true if successfully logged into the reader.
		/// </returns>
		internal bool Login(string username, string password)
		{
			string smessage;
			if (mbConnected==false)
			{
				return false;
			}
			if (username == null || password == null)
			{
				return false;
			}
			// prevent from spliting up login and password response between messages
			StopListen();
			smessage=SendReceiveMessage(username, false);
			smessage = smessage + SendReceiveMessage(password, false);
			// A rejected login raises Disconnected but leaves the socket open and async reading
			// off.
			if (smessage.IndexOf("Invalid Username and/or Password") != -1)
			{
				if (Disconnected != null)
				{
					Disconnected(smessage);
				}
				return false;
			}
			else
			{
				StartListen();
			}
			return true;
		} // end login

		/// <summary>
		/// Close the open connection.
		/// </summary>
		internal override void Close()
		{
			try
			{
				if (mSock.Connected)
				{
					if (mbConnected)
					{
						// send control A and quit
						Send(Convert.ToChar(1) + "Q\r\n");
					}
					mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
				}
				// A socket the reader already dropped no longer reports Connected; it is closed too.
				mSock.Close();
				mbConnected = false;
				mWorkerThread.Kill();
				mWorkerThread.MessageReceived -= new MessageDelegate(mWorkerThread_MessageReceived);
				mWorkerThread.DataReceived -= new DataDelegate(mWorkerThread_DataReceived);
				mWorkerThread.Disconnected -= new DisconnectDelegate(mWorkerThread_Disconnected);
				if (mWorkerThread.ThreadObj.IsAlive)
				{
					// The thread is aborted only if Kill() did not end it; the
					// ThreadAbortException is caught below by matching its message text.
					mWorkerThread.ThreadObj.Abort();
					System.Threading.Thread.Sleep(10);
				}
			}
			catch(System.Exception e)
			{
				if (e.Message.IndexOf("was aborted") != -1)
				{
					if (mSock != null)
					{
						if (mSock.Connected)
						{
							mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
							mSock.Close();
						}
						mSock = null;
					} // end if
				}
				else
				{
					System.Diagnostics.Trace.WriteLine("Exception closing connection: " + e.Message);
				}
			}
			// Disconnected is raised even when closing failed, so listeners always see the close.
			if (Disconnected != null)		
			{
				Disconnected("Disconnected by the user");
			}
		}// end Close()		

		/// <summary>
		/// Close the open connection.
		/// </summary>
		/// <param name="bSilent">When true close without sending the disconnected message.</param>
		internal void Close(bool bSilent)
		{
			try
			{
				if (mSock.Connected)
				{
					if (mbConnected)
					{
						// send control A
						Send(Convert.ToChar(1) + "Q\r\n");
					}
				}
				// Unlike Close(), this stops the worker thread before shutting down the
				// socket, also when the reader already dropped the connection.
				mWorkerThread.Kill();
				mWorkerThread.MessageReceived -= new MessageDelegate(mWorkerThread_MessageReceived);
				mWorkerThread.DataReceived -= new DataDelegate(mWorkerThread_DataReceived);
				mWorkerThread.Disconnected -= new DisconnectDelegate(mWorkerThread_Disconnected);
				if (mWorkerThread.ThreadObj.IsAlive)
				{
					mWorkerThread.ThreadObj.Abort();
					System.Threading.Thread.Sleep(10);
				}
				if (mSock.Connected)
					mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
				mSock.Close();
				mbConnected = false;
			}
			catch(System.Exception e)
			{
				if (e.Message.IndexOf("was aborted") != -1)
				{
					if (mSock != null)
					{
						if (mSock.Connected)
						{
							mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
							mSock.Close();
						}
						mSock = null;
					} // end if
				}
			}
			if ((bSilent == false) && (Disconnected != null))
			{
				Disconnected("Disconnected by the user");
			}
		}// end Close()

		internal override void Send(string strToSend)
		{
			if (mbConnected == false)
			{
				if (Disconnected != null)
				{
					Disconnected("Reader Disconnected");
				}
				return;
			}
			byte[] aBytes;
			aBytes = System.Text.Encoding.ASCII.GetBytes(strToSend);
			try
			{
				// Any send switches async reading back on, which undoes an earlier StopListen().
				mWorkerThread.AsyncRead = true;	// Turn back on the async read
				if (aBytes.Length > 0)
				{
					mSock.Send(aBytes);
				}
			}
			catch(System.Net.Sockets.SocketException sockEx)
			{
				// Only an aborted connection marks the reader as disconnected; other socket errors
				// are swallowed and the send is lost.
				if (sockEx.Message.IndexOf("was aborted") != -1)
				{
					mbConnected = false;
					if (Disconnected != null)
					{
						Disconnected("Reader Disconnected");
					}
				}
			}
		}// end Send()

		/// <summary>
		/// Send command and put thread listening until a reply response or timeout.
		/// </summary>
		/// <param name="sinput">Command to send.</param>
		/// <returns>The response or an exception.</returns>
		internal string TransactSync(string sinput)
		{
			bool bsave=false;
			byte[] aBytes;
			DateTime dt1, dt2;
			TimeSpan ts1;
			StringBuilder sb1 = new StringBuilder();
			aBytes = System.Text.Encoding.ASCII.GetBytes(sinput);
			dt1 = System.DateTime.Now;
			ts1 = System.TimeSpan.Zero;
			try
			{
				if (mbConnected == false)
				{
					return("Not Connected!");
				}
				// Async reading is paused so the worker thread's buffer collects this reply for
				// polling here instead of passing it out as events; the saved state is put back on
				// every path.
				bsave = mWorkerThread.AsyncRead;
				mWorkerThread.AsyncRead = false;
				// Discards leftover text so an earlier unsolicited message is not taken as the
				// start of this reply.
				CleanBuffer();
				if (sinput.Length > 0)
				{
					mSock.Send(aBytes);
				}
				System.Threading.Thread.Sleep(1);
				string stext;
				stext = CleanBuffer();
				sb1.Append(stext);
				string stemp=null;
				do
				{
					stext = CleanBuffer();
					sb1.Append(stext);
					stemp = sb1.ToString();
					// A reply is complete when it ends in a NUL (char 0). Each pass waits about 20
					// ms (10 ms here plus 10 ms in CleanBuffer), so the default 4000 ms Timeout
					// allows roughly 200 polls.
					if (stemp.EndsWith(Convert.ToChar(0).ToString()))
					{
						break;
					}
					System.Threading.Thread.Sleep(10);
					dt2 = System.DateTime.Now;
					ts1 = dt2.Subtract(dt1);
				}
				while (ts1.TotalMilliseconds < mTimeoutInterval);
				// A reply that has not ended in NUL by the timeout is treated as lost, even when
				// part of it has arrived.
				if (!stemp.EndsWith(Convert.ToChar(0).ToString()))
				{
					// timeout...
					throw(new Exception("Request timeout"));
				}
			}
			catch (System.Net.Sockets.SocketException)
			{
				mWorkerThread.AsyncRead = bsave;
				throw;
			}
			catch (System.Exception)
			{
				mWorkerThread.AsyncRead = bsave;
				throw;
			}
			finally
			{
				mWorkerThread.AsyncRead = bsave;
			}
			return sb1.ToString();
		}

		/// <summary>
		/// Send a message to the reader, wait for the response and return the response.
		/// </summary>
		/// <param name="strToSend">The message to send to the reader.</param>
		/// <param name="bPrompt">When false returns only the value without the name of the tag.</param>
		/// <returns>The values from the reader.</returns>
		internal override string SendReceiveMessage(string strToSend, bool bPrompt)
		{
			// Only one synchronous exchange may run at a time, because concurrent callers would
			// read each other's replies from the shared buffer; the check and the flag are taken
			// together.
			lock (this)
			{
				if (mbSync)
				{
					throw (new Exception("SendReceiveMessage() busy."));
				}
				if (mbConnected == false)
				{
					throw (new Exception("Not connected"));
				}
				mbSync = true;
			}
			string stemp, sres="";
			stemp = strToSend;
			if (!(strToSend.EndsWith("\r\n")))
			{
				stemp = stemp + "\r\n";
			}
			try
			{
				if (bPrompt == false)
				{
					// The Control-A prefix makes the command return a bare value rather than a
					// full prompt-style reply.
					stemp = Convert.ToChar(1).ToString() + stemp;
				} // end braces
				string sbuff;
				sbuff = TransactSync(stemp);
				if (sbuff.IndexOf("Bye!") != -1)
				{
					mbConnected = false;
					if (Disconnected != null)
					{
						Disconnected(sbuff);
						sres = "";
					}
				}
				else
				{
					// Replies to Reboot and FactorySettings may contain "Error" without having
					// failed, so they are parsed like normal replies.
					if ((sbuff.IndexOf("Error") >= 0) && (stemp.ToUpper().IndexOf("REBOOT") == -1) &&
						(stemp.ToUpper().IndexOf("FACTORYSETTINGS") == -1))
					{
							sres = sbuff;
					}
					else
					{
						if (bPrompt == false)
						{
							string[] sarray;
							sarray = sbuff.Split('=');
							// Only a reply with exactly one '=' is split; for example "ReaderName
							// = Dock1\r\n\0" gives "Dock1". A reply with several '=' is returned
							// whole, minus the terminator.
							if (sarray.GetUpperBound(0) == 1)
							{
								sres = sarray[1].Replace("\r\n" + Convert.ToChar(0), "").Trim();
							}
							else
							{
								sres = sbuff.Replace("\r\n" + Convert.ToChar(0), "").Trim();
							}
							// Strips NULs that are left when the terminator was not preceded by
							// CRLF.
							sres = sres.Replace("\0", "");
						} 
						else
						{
							sres = sbuff;
						}
					}
				}
			}
			catch(Exception)
			{
				mbSync = false;
				throw;
			}
			mbSync = false;

			return sres;
		} // end SendReceiveMessage


		/// <summary>
		/// Returns the text collected by the worker thread.
		/// </summary>
		/// <returns>The response from the reader.</returns>
		internal string CleanBuffer()
		{
			if (mbConnected == false)
			{
				return("Not Connected!");
			}
			// Gives the worker thread a 10 ms head start to collect more text before the buffer is
			// read.
			System.Threading.Thread.Sleep(10);	// wait a bit = 10mSec
			return mWorkerThread.CleanUpText;
		}

		/// <summary>
		/// Start polling the reader
		/// </summary>
		internal void StartListen()
		{
			if (mWorkerThread != null)
			{
				if (mWorkerThread.AsyncRead == false)
				{
					mWorkerThread.AsyncRead = true;
				}
			}
		}

		/// <summary>
		/// Stop polling the reader
		/// </summary>
		internal void StopListen()
		{
			if (mWorkerThread != null)
			{
				if (mWorkerThread.AsyncRead == true)
				{
					mWorkerThread.AsyncRead = false;
				}
			}
		}

		internal override void Dispose()
		{
			try
			{
				if (mSock != null && mSock.Connected)
				{
					mSock.Shutdown(System.Net.Sockets.SocketShutdown.Both);
					mSock.Close();
				}
				if ((mWorkerThread != null) && (mWorkerThread.ThreadObj != null))
				{
					mWorkerThread.Dispose();
				}
			}
			catch (System.Threading.ThreadAbortException)
			{
			}
		}
	}
}
