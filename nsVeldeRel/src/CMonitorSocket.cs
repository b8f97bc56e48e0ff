using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace nsVeldeRel
{
	/// <summary>
	/// This uses UDP to listen for messages.
	/// </summary>
	internal class CMonitorSocket : IDisposable
	{
		/// <summary>
		/// Receives UDP heartbeat datagrams on a background thread and raises MessageReceived with
		/// each one decoded as ASCII.
		/// </summary>
		internal Socket mUDPsocket;
		private Thread mReceiveThread;

		internal int Timeout
		{
			get
			{
				return  mTimeoutInterval;
			}
			set
			{
				mTimeoutInterval = value;
			}
		}

		internal bool EndThread
		{
			get
			{
				return (mbEndThread);
			}
			set
			{
				mbEndThread = value;
			}
		}

		// variables
		internal string msMessage="";
		private int mTimeoutInterval = 23000; // mSec

		// thread exit control
		private volatile bool mbEndThread = true;

		// Event Handler to pass when a heart beat is received.
		internal event HeartbeatDelegate MessageReceived;

		// constructor
		internal CMonitorSocket()
		{
		} // end constructor

		/// <summary>
		/// Open a socket to listen for heartbeats
		/// </summary>
		/// <param name="iport">The ip Port to listen on</param>
		/// <seealso cref="Close"/>
		internal void Open(int iport)
		{
			// set up the end point. any remote host, on the specifed port
			IPEndPoint rEndPoint;
			
			// Reopening closes the earlier socket and thread first, so the port is not bound
			// twice.
			if ((mReceiveThread != null) || (mUDPsocket != null))
			{
				Close();
			}
			rEndPoint = new IPEndPoint(System.Net.IPAddress.Any, iport);
			// set up the socket used
			mUDPsocket = new System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork,
					System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp);
			// create the thread and set the delegate
			mReceiveThread = new Thread(new ThreadStart(ReceiveData));
			// As a background thread, it does not keep the process alive if Close() is never
			// called.
			mReceiveThread.IsBackground = true;
			mReceiveThread.Name = "Zorvex UDP Socket Thread";
			// EndThread must be false before Start(), or the receive loop would exit at once.
			EndThread = false;
			// and go for it!
			mUDPsocket.	Bind(rEndPoint);
			mReceiveThread.Start();
			Thread.Sleep(1);
		}// end open

		/// <summary>
		/// Close the socket
		/// </summary>
		/// <seealso cref="Open"/>
		internal void Close()
		{
			try
			{
				// signal the thread to end
				EndThread = true;
				Thread.Sleep(1);
				// close the socket, fires exception in the thread
				if (mUDPsocket != null)
				{
					// Closing the socket makes the blocking ReceiveFrom throw, so the loop
					// re-checks EndThread; Abort is used only if the thread is still running.
					mUDPsocket.Close();
				}
				if (mReceiveThread != null)
				{
					if (mReceiveThread.IsAlive)
					{
						mReceiveThread.Abort();
						Thread.Sleep(100);
					}
				}
			}
			catch(System.Exception e)
			{
				if (e.Message.IndexOf("was aborted") != -1)
				{
					if (mUDPsocket != null)
					{
						mUDPsocket.Close();
						mUDPsocket = null;
					} // end braces
				} // end if
			}
		}// end close

		/// <summary>
 		/// The worker thread loop. 
		/// </summary>
		private void ReceiveData()
		{
			// create an end point. You need to specifiy an end point, but since UDP doesn't
			// use a connection, you can receive a message from any host
			EndPoint rEndPoint = new IPEndPoint(IPAddress.Any, 3980);
			int iRecv = 0;
			int iBuffSize = 2048;
			byte[] rRecvBytes=null;
			// keep going until the semaphore says to stop and the thread is signaled to exit
			while (EndThread == false)
			{
				iRecv = 0;
				try
				{
					rRecvBytes = new byte[iBuffSize];
					iRecv = mUDPsocket.ReceiveFrom(rRecvBytes,SocketFlags.None, ref rEndPoint);
				}
				catch(System.Net.Sockets.SocketException sockEx)
				{
					if (sockEx.ErrorCode == (int)SocketError.ConnectionReset)
					{
						// 10054 is connection reset, which a UDP socket can report after an
						// earlier send was refused; the loop keeps listening.
						iRecv = 0; // might be currupted? ignore
					}
					else
					{
						if (sockEx.ErrorCode == (int)SocketError.MessageSize)
						{
							// 10040 means the datagram was larger than the buffer. The buffer
							// grows by 10 bytes on each failure, so a large datagram takes many
							// rounds before it fits.
							iBuffSize += 10;
							iRecv = 0; // size too large
						}
					}
				}
				// iRecv is reset before each receive, so a failed receive never re-raises the
				// previous message.
				if (iRecv > 0 && MessageReceived != null)
				{
					MessageReceived(this, Encoding.ASCII.GetString(rRecvBytes, 0, iRecv));
				}
			}
		} // end ReceiveData

		// IDisposable
		public void Dispose()
		{
			Close();
		}
	} // end class
} // end namespace 
