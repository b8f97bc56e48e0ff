using System.Collections;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using nsVeldeRel;
using Xunit;

public class ServerTests
{
    /// <summary>A reader logged in and told to notify the given port on 127.0.0.1 as tags join its list.</summary>
    static clsReader Notifying(StandIn standIn, int port)
    {
        var reader = new clsReader();
        reader.ConnectAndLogin("127.0.0.1", standIn.Port, "alien", "password");
        // NotifyAddress says where the reader sends notifications, and NotifyMode On turns the
        // sending on.
        reader.NotifyAddress = "127.0.0.1:" + port;
        reader.NotifyMode = "On";
        return reader;
    }

    [Fact]
    public void NotificationsReachTheServerBeforeAndAfterARestart()
    {
        int port = StandIn.FreePort();
        using (var standIn = new StandIn("--name Dock7"))
        {
            var server = new CAlienServer(port, "127.0.0.1");
            string heard = null;
            var got = new AutoResetEvent(false);
            CAlienServer.ServerMessageReceivedEventHandler handler = msg => { heard = msg; got.Set(); };
            server.ServerMessageReceived += handler;
            server.StartListening();
            var reader = Notifying(standIn, port);
            reader.NotifyFormat = "XML";
            standIn.Feed("AAAA 1");
            Assert.True(got.WaitOne(5000));
            INotifyInfo ni;
            Assert.Equal(1, server.ParseNotification(heard, out ni));
            Assert.Equal("Dock7", ni.ReaderName);

            // With no handler the notification is parsed and kept, trigger lines and all.
            server.ServerMessageReceived -= handler;
            standIn.Feed("BBBB 2");
            INotifyInfo[] kept = null;
            // Each call drains what was kept, so this spins until at least one notification has
            // arrived.
            Assert.True(SpinWait.SpinUntil(() => server.GetCurrentNotifications(out kept) > 0, 5000));
            Assert.Equal("BBBB", kept[0].TagList[0].TagID);
            // Both trigger fields come back as the string "0".
            Assert.Equal("0", kept[0].StartTriggerLines);
            Assert.Equal("0", kept[0].StopTriggerLines);

            server.StopListening();
            // After StopListening nothing accepts on the port, so a new connection is refused with
            // a SocketException.
            Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", port));
            server.ServerMessageReceived += handler;
            server.StartListening();
            // NotifyNow makes the reader send at once without a new tag, and BBBB is still on its
            // list.
            reader.NotifyNow();
            Assert.True(got.WaitOne(5000));
            Assert.Contains("BBBB", heard);
            server.StopListening();
            reader.Disconnect();
        }
    }

    [Fact]
    public void RejectedNotificationIsReportedAndNotKept()
    {
        int port = StandIn.FreePort();
        var server = new CAlienServer(port, "127.0.0.1");
        string error = null;
        server.ServerSocketError += msg => error = msg;
        server.StartListening();
        INotifyInfo[] kept;
        // Draining first means the later count covers only this connection.
        server.GetCurrentNotifications(out kept);
        // The XML is cut off inside an end tag, but the NUL still ends the message, so it is
        // parsed, fails, and reaches ServerSocketError.
        byte[] broken = Encoding.ASCII.GetBytes("#Alien\r\n<VeldeRel-Reader-Notification><ReaderName>X</Reader\0");
        using (var c = new TcpClient("127.0.0.1", port))
            c.GetStream().Write(broken, 0, broken.Length);
        Assert.True(SpinWait.SpinUntil(() => error != null, 5000));
        Assert.Equal(0, server.GetCurrentNotifications(out kept));
        server.StopListening();
    }

    [Fact]
    public void EachServerKeepsItsOwnNotificationsOneByOne()
    {
        int portA = StandIn.FreePort(), portB = StandIn.FreePort();
        var a = new CAlienServer(portA, "127.0.0.1");
        var b = new CAlienServer(portB, "127.0.0.1");
        a.StartListening();
        b.StartListening();
        using (var c = new TcpClient("127.0.0.1", portA))
        using (var d = new TcpClient("127.0.0.1", portB))
        {
            // Two notifications in one chunk, and the start of a third, whose rest comes later.
            Write(c, Note("A1") + Note("A2") + "#Alien Reader Notification Message\r\n#ReaderName: A3");
            Write(d, Note("B1"));
            // Each server keeps only what its own port received, so B1 never shows up on a.
            Assert.Equal(new[] { "A1", "A2" }, Kept(a, 2));
            Write(c, "\r\nTag:3333, Ant:0\r\n\0");
            Assert.Equal(new[] { "A3" }, Kept(a, 1));
            Assert.Equal(new[] { "B1" }, Kept(b, 1));
            // A client that is done is let go: the server closes its side too.
            c.Client.Shutdown(SocketShutdown.Send);
            c.ReceiveTimeout = 5000;
            // Read returns 0 only at end of stream; if the server kept its side open, the
            // five-second timeout would throw instead.
            Assert.Equal(0, c.GetStream().Read(new byte[1], 0, 1));
        }
        // A client that resets its connection is let go too.
        var e = new TcpClient("127.0.0.1", portB);
        Write(e, "#Alien");
        // Linger on with a zero timeout makes Close send a reset instead of an orderly close.
        e.Client.LingerState = new LingerOption(true, 0);
        e.Client.Close();
        // The count reaching zero shows b dropped the reset connection.
        Assert.True(SpinWait.SpinUntil(() => b.ActiveConnectionsCount == 0, 5000));
        a.StopListening();
        b.StopListening();
    }

    static string Note(string reader)
    {
        return "#Alien Reader Notification Message\r\n#ReaderName: " + reader + "\r\nTag:1111, Ant:0\r\n\0";
    }

    static void Write(TcpClient c, string text)
    {
        byte[] bytes = Encoding.ASCII.GetBytes(text);
        c.GetStream().Write(bytes, 0, bytes.Length);
    }

    /// <summary>The reader names of the next notifications the server keeps, once it has kept that many.</summary>
    static string[] Kept(CAlienServer server, int count)
    {
        var names = new System.Collections.Generic.List<string>();
        // Each call drains what the server kept, so names gathers across calls until it reaches
        // count or five seconds pass.
        SpinWait.SpinUntil(() =>
        {
            INotifyInfo[] kept;
            server.GetCurrentNotifications(out kept);
            foreach (INotifyInfo ni in kept) names.Add(ni.ReaderName);
            return names.Count >= count;
        }, 5000);
        // Collecting once more after a pause lets a caller comparing the array also catch more
        // notifications than expected.
        Thread.Sleep(300);
        INotifyInfo[] more;
        server.GetCurrentNotifications(out more);
        foreach (INotifyInfo ni in more) names.Add(ni.ReaderName);
        return names.ToArray();
    }

    [Fact]
    public void ServerBoundToOneAddressHasNoAddressList()
    {
        var server = new CAlienServer(StandIn.FreePort(), "127.0.0.1");
        string[] all;
        // Bound to one given address, the server has no address list: the count is zero, the out
        // array is null and IPAddresses is null.
        Assert.Equal(0, server.GetAllIPAddressesStrings(out all));
        Assert.Null(all);
        Assert.Null(server.IPAddresses);
    }

    [Fact]
    public void StateMonitoringReportsTheReadersInfo()
    {
        using (var standIn = new StandIn())
        {
            var reader = new clsReader();
            reader.ConnectAndLogin("127.0.0.1", standIn.Port, "alien", "password");
            Hashtable state = null;
            reader.ReaderStateChanged += s => state = s;
            // With ReaderStateMonitoring on, a change such as AutoMode On raises
            // ReaderStateChanged with a Hashtable of settings keyed by name.
            reader.ReaderStateMonitoring = true;
            reader.AutoMode = "On";
            Assert.True(SpinWait.SpinUntil(() => state != null, 5000));
            Assert.Equal("On", state["AutoMode"]);
            reader.Disconnect();
        }
    }
}
