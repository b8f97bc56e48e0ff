// Stand-in for the Windows serial-port stream that CAlienComPort uses (nsAlienSS.SerialStream),
// which can't be had here. It opens the port's device path as files (Mono's SerialPort can't open
// a pseudo-terminal): "COMn:" maps to the environment variable COMn when set, else /dev/ttyS(n-1).
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace nsAlienSS
{
    public class SerialStream : Stream
    {
        private FileStream mIn, mOut;

        [DllImport("libc")]
        private static extern int tcflush(int fd, int queue);

        public SerialStream()
        {
        }

        public static string DevicePath(string port)
        {
            string name = port.Trim().TrimEnd(':').ToUpper();
            string path = Environment.GetEnvironmentVariable(name);
            if (!string.IsNullOrEmpty(path))
            {
                return path;
            }
            return "/dev/ttyS" + (int.Parse(name.Substring(3)) - 1);
        }

        public void Open(string port)
        {
            Close();
            string path = DevicePath(port);
            mIn = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
            mOut = new FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
        }

        /// <summary>A pseudo-terminal has no line speed: the settings hold whenever the port is open.</summary>
        public bool SetPortSettings(uint baud)
        {
            return mIn != null && baud > 0;
        }

        /// <summary>Reads block until a byte arrives; the reading thread is aborted on Close.</summary>
        public void SetTimeouts(int readInterval, int readMultiplier, int readConstant, int writeMultiplier, int writeConstant)
        {
        }

        /// <summary>Discards what the device holds unread and unsent.</summary>
        public void Purge()
        {
            if (mOut != null)
            {
                try { tcflush((int)mOut.SafeFileHandle.DangerousGetHandle(), 2); } catch (Exception) { }
            }
        }

        public override void Close()
        {
            if (mIn != null) { mIn.Dispose(); mIn = null; }
            if (mOut != null) { mOut.Dispose(); mOut = null; }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            if (mIn == null) { throw new IOException("Port is not open"); }
            return mIn.Read(buffer, offset, count);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            if (mOut == null) { throw new IOException("Port is not open"); }
            mOut.Write(buffer, offset, count);
            mOut.Flush();
        }

        public override void Flush() { }
        public override bool CanRead { get { return mIn != null; } }
        public override bool CanWrite { get { return mOut != null; } }
        public override bool CanSeek { get { return false; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }
}
