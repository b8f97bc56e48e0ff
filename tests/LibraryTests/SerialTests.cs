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
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            A = Path.Combine(dir, "a");
            B = Path.Combine(dir, "b");
            mSocat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + A + " pty,raw,echo=0,link=" + B) { UseShellExecute = false });
            SpinWait.SpinUntil(() => File.Exists(A) && File.Exists(B), 5000);
            Environment.SetEnvironmentVariable(com, B);
        }
        public void Dispose() { mSocat.Kill(); mSocat.WaitForExit(); }
    }

    [Fact]
    public void ReaderOnASerialPort()
    {
        using (var pty = new PtyPair("COM1"))
        using (var standIn = new StandIn("--serial " + pty.A + " --name SerialDock"))
        {
            var reader = new clsReader();
            reader.InitOnCom(1);
            Assert.Equal("Connected", reader.Connect());
            Assert.Equal("SerialDock", reader.ReaderName);
            reader.PersistTime = "5";
            Assert.Equal("5", reader.PersistTime);
            standIn.Feed("CCCC 0");
            TagInfo[] tags;
            Assert.Equal(1, AlienUtils.ParseTagList(reader.TagList, out tags));
            Assert.Equal("CCCC", tags[0].TagID);
            reader.Disconnect();
            Assert.False(reader.IsConnected);
        }
    }

    [Fact]
    public void SerialPortWithNoReaderBehindIt()
    {
        using (new PtyPair("COM2"))
        {
            var reader = new clsReader();
            reader.InitOnCom(2);
            reader.ComTimeOutInterval = 500;
            Assert.Equal("Can't connect", reader.Connect());
            Assert.False(reader.IsConnected);
        }
    }

    [Fact]
    public void SerialDiscoveryFindsTheReaderByName()
    {
        const string key = @"HARDWARE\DEVICEMAP\SERIALCOMM";
        using (var pty = new PtyPair("COM1"))
        using (var standIn = new StandIn("--serial " + pty.A + " --name Found"))
        {
            // Mono keeps the registry in files; the port list is where Windows keeps it.
            Registry.LocalMachine.CreateSubKey(key).SetValue(@"\Device\Serial0", "COM1");
            try
            {
                var monitor = new clsReaderMonitor();
                Assert.Equal("", monitor.CheckComPorts());
                IReaderInfo[] found;
                Assert.Equal(1, monitor.GetReaderListOnSerial(out found));
                Assert.Equal("Found", found[0].Name);
                Assert.Equal(1, found[0].ComPort);
            }
            finally
            {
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
            monitor.StopListening();
        }
    }
}
