using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using nsVeldeRel;
using Xunit;

public class SerialTests
{
    /// <summary>A connected pair of pseudo-terminals (socat); COMn maps to the second one.</summary>
    sealed class PtyPair : IDisposable
    {
        public readonly string A, B;
        readonly Process mSocat;
        public PtyPair(string com)
        {
            // A fresh directory for each pair keeps the link names of different pairs from
            // clashing.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            A = Path.Combine(dir, "a");
            B = Path.Combine(dir, "b");
            // The raw,echo=0 options pass bytes unchanged and without echo, so commands written to
            // one end are not read back as replies.
            mSocat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + A + " pty,raw,echo=0,link=" + B) { UseShellExecute = false });
            // socat creates the links after it starts, so this waits up to five seconds for both
            // before anything opens them.
            SpinWait.SpinUntil(() => File.Exists(A) && File.Exists(B), 5000);
            // The variable is set in this process, where the library runs.
            Environment.SetEnvironmentVariable(com, B);
        }
        public void Dispose() { mSocat.Kill(); mSocat.WaitForExit(); }
    }

    /// <summary>How many files this process holds open on the device that the path links to.</summary>
    static int OpenHandles(string path)
    {
        // Lists this process's descriptors and counts those whose link target ends with the device
        // path; readlink -f resolves B to that device, and grep -c prints 0 when none match.
        var ls = Process.Start(new ProcessStartInfo("sh", "-c 'ls -l /proc/" + Process.GetCurrentProcess().Id +
            "/fd | grep -c -- \"-> $(readlink -f " + path + ")$\"'") { UseShellExecute = false, RedirectStandardOutput = true });
        string count = ls.StandardOutput.ReadToEnd();
        ls.WaitForExit();
        return int.Parse(count.Trim());
    }

    [Fact]
    public void ReaderOnASerialPort()
    {
        using (var pty = new PtyPair("COM1"))
        using (var standIn = new StandIn("--serial " + pty.A + " --name SerialDock"))
        {
            var reader = new clsReader();
            // Port 1 stands for COM1, which the PtyPair constructor bound to B.
            reader.InitOnCom(1);
            Assert.Equal("Connected", reader.Connect());
            Assert.Equal("SerialDock", reader.ReaderName);
            reader.PersistTime = "5";
            Assert.Equal("5", reader.PersistTime);
            standIn.Feed("CCCC 0");
            // The start of a reply cut short is on the line: the next command reads its own reply.
            using (var line = new FileStream(pty.A, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1))
                line.Write(System.Text.Encoding.ASCII.GetBytes("ReaderName = Ser"), 0, 16);
            // The pause lets the partial reply reach the port before TagList sends its own
            // command.
            Thread.Sleep(200);
            TagInfo[] tags;
            // Despite the stray bytes, TagList holds exactly the one fed tag.
            Assert.Equal(1, AlienUtils.ParseTagList(reader.TagList, out tags));
            Assert.Equal("CCCC", tags[0].TagID);
            // Another reader made meanwhile has a port of its own.
            new clsReader();
            reader.Disconnect();
            Assert.False(reader.IsConnected);
            // Zero descriptors on the device shows Disconnect closed the port, even with a second
            // clsReader created after it.
            Assert.Equal(0, OpenHandles(pty.B));
        }
    }

    [Fact]
    public void SerialPortWithNoReaderBehindIt()
    {
        using (var pty = new PtyPair("COM2"))
        {
            var reader = new clsReader();
            reader.InitOnCom(2);
            reader.ComTimeOutInterval = 500;
            // Nothing serves A yet, so no reply comes and Connect reports "Can't connect" with the
            // link left closed.
            Assert.Equal("Can't connect", reader.Connect());
            Assert.False(reader.IsConnected);
            // A device that answers each command with an error: Connect returns it and lets the port go.
            using (var input = new FileStream(pty.A, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1))
            using (var output = new FileStream(pty.A, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1))
            {
                // The reply ends with CR LF and a NUL, the same ending the parse tests use for a
                // complete message.
                byte[] error = System.Text.Encoding.ASCII.GetBytes("Error 9: Busy\r\n\0");
                new Thread(() =>
                {
                    // One error reply goes out after each newline read, so every command line gets
                    // an answer; the loop ends on end of stream or when a read throws as the
                    // streams close.
                    try { int b; while ((b = input.ReadByte()) != -1) if (b == '\n') output.Write(error, 0, error.Length); }
                    catch (Exception) { }
                }) { IsBackground = true }.Start();
                // Connect hands back the first error reply as its result instead of "Connected".
                Assert.StartsWith("Error 9", reader.Connect());
                Assert.False(reader.IsConnected);
                Assert.Equal(0, OpenHandles(pty.B));
            }
        }
    }

    [Fact]
    public void SerialDiscoveryFindsTheReaderByName()
    {
        // This key under HKLM lists serial ports as device name to COM name.
        const string key = @"HARDWARE\DEVICEMAP\SERIALCOMM";
        using (var pty = new PtyPair("COM12"))
        using (var standIn = new StandIn("--serial " + pty.A + " --name Found"))
        {
            // Mono keeps the registry in files; the port list is where Windows keeps it.
            Registry.LocalMachine.CreateSubKey(key).SetValue(@"\Device\Serial0", "COM12");
            try
            {
                var monitor = new clsReaderMonitor();
                Assert.Equal("", monitor.CheckComPorts());
                IReaderInfo[] found;
                // The port list comes from the planted registry value, so COM12 is probed and its
                // reader found by name.
                Assert.Equal(1, monitor.GetReaderListOnSerial(out found));
                Assert.Equal("Found", found[0].Name);
                Assert.Equal(12, found[0].ComPort);
                // A handler that throws ends that check only: the next one probes the port again.
                monitor.ReaderRenewedOnSerial += r => { throw new InvalidOperationException("handler"); };
                Assert.Throws<InvalidOperationException>(() => monitor.CheckComPorts());
                Assert.Throws<InvalidOperationException>(() => monitor.CheckComPorts());
            }
            finally
            {
                // The key is deleted with its value, so a later run starts with no listed port.
                Registry.LocalMachine.DeleteSubKeyTree(key);
            }
        }
    }

    [Fact]
    public void NetworkDiscoveryHearsHeartbeatsUntilTheyStop()
    {
        var monitor = new clsReaderMonitor();
        var added = new ManualResetEvent(false);
        var removed = new ManualResetEvent(false);
        monitor.ReaderAdded += r => added.Set();
        monitor.ReaderRemoved += r => removed.Set();
        // A handler that throws on the first tick does not end the monitoring.
        bool thrown = false;
        monitor.ReaderListUpdated += () => { if (!thrown) { thrown = true; throw new InvalidOperationException("handler"); } };
        monitor.StartListening();
        try
        {
            using (var standIn = new StandIn("--heartbeat --name Beat"))
            {
                var reader = new clsReader();
                reader.ConnectAndLogin("127.0.0.1", standIn.Port, "alien", "password");
                reader.HeartbeatTime = "1";
                Assert.True(added.WaitOne(5000));
                IReaderInfo[] found = null;
                // Earlier heartbeats may still carry the old interval, so the wait repeats until
                // the list holds one reader reporting HeartBeatTime 1.
                Assert.True(SpinWait.SpinUntil(() => monitor.GetReaderListOnNetwork(out found) == 1 && found[0].HeartBeatTime == 1, 5000));
                Assert.Equal("Beat", found[0].Name);
                Assert.Equal(standIn.Port, found[0].TelnetPort);
                reader.Disconnect();
            }
            Assert.True(removed.WaitOne(5000));
            IReaderInfo[] left;
            Assert.Equal(0, monitor.GetReaderListOnNetwork(out left));
        }
        finally
        {
            // Sitting in finally, this stops listening even when an assertion fails first.
            monitor.StopListening();
        }
    }
}
