using System.Threading;
using nsVeldeRel;
using Xunit;

public class ReaderTests
{
    /// <summary>
    /// InitOnNetwork comes before Connect, and Connect is expected to return the text "Connected",
    /// so a failed start ends the test here.
    /// </summary>
    static clsReader Connected(StandIn standIn)
    {
        var reader = new clsReader();
        reader.InitOnNetwork("127.0.0.1", standIn.Port);
        Assert.Equal("Connected", reader.Connect());
        return reader;
    }

    [Fact]
    public void ConnectLoginSetAndDisconnect()
    {
        using (var standIn = new StandIn("--name Dock1"))
        {
            var reader = Connected(standIn);
            Assert.True(reader.Login("alien", "password"));
            Assert.Equal("Dock1", reader.SendReceive("Get ReaderName", false));
            // The setter takes a string, and the getter is expected to give back the same string.
            reader.AutoStopTimer = "500";
            Assert.Equal("500", reader.AutoStopTimer);
            Assert.Contains("Unknown setting", Assert.ThrowsAny<System.Exception>(() => reader.SendReceive("Get NoSuchThing", false)).Message);
            reader.Disconnect();
            Assert.False(reader.IsConnected);
            // A second Disconnect does not throw; it returns "Not connected".
            Assert.Equal("Not connected", reader.Disconnect());
        }
    }

    [Fact]
    public void WrongPasswordIsRefused()
    {
        using (var standIn = new StandIn())
        {
            var reader = Connected(standIn);
            string said = null;
            // A refused login is reported through the Disconnected event with the reader's
            // message, and Login itself returns false.
            reader.Disconnected += msg => said = msg;
            Assert.False(reader.Login("alien", "wrong"));
            Assert.Contains("Invalid Username and/or Password", said);
        }
    }

    [Fact]
    public void TagListHoldsFedReadsInTextAndXml()
    {
        using (var standIn = new StandIn())
        {
            var reader = Connected(standIn);
            reader.Login("alien", "password");
            // Each Feed line is a tag ID and an antenna, and the trailing space in the first is
            // tolerated; feeding E200 0001 twice gives one entry with ReadCount 2, so the list
            // holds two tags.
            standIn.Feed("E200 0001 0 ");
            standIn.Feed("E200 0002 1");
            standIn.Feed("E200 0001 0");
            TagInfo[] tags;
            Assert.Equal(2, AlienUtils.ParseTagList(reader.TagList, out tags));
            Assert.Equal("E200 0002", tags[1].TagID);
            Assert.Equal(1, tags[1].Antenna);
            Assert.Equal(2, tags[0].ReadCount);
            // TagListFormat changes the form TagList returns, and ParseTagList reads either form.
            reader.TagListFormat = "XML";
            Assert.Equal(2, AlienUtils.ParseTagList(reader.TagList, out tags));
            Assert.Equal("E200 0001", tags[0].TagID);
            reader.ClearTagList();
            Assert.Equal(0, AlienUtils.ParseTagList(reader.TagList, out tags));
            reader.Disconnect();
        }
    }

    [Fact]
    public void LostReaderEndsTheLinkWhenQuitOnSocketFailure()
    {
        var gone = new ManualResetEvent(false);
        clsReader reader, staying;
        using (var standIn = new StandIn())
        {
            reader = new clsReader();
            reader.QuitOnSocketFailure = true;
            reader.InitOnNetwork("127.0.0.1", standIn.Port);
            Assert.Equal("Connected", reader.Connect());
            reader.Login("alien", "password");
            reader.Disconnected += msg => gone.Set();
            // Without QuitOnSocketFailure the link stays until Disconnect, and waits idle till then.
            staying = new clsReader();
            staying.ConnectAndLogin("127.0.0.1", standIn.Port, "alien", "password");
        }
        Assert.True(gone.WaitOne(5000));
        Assert.False(reader.IsConnected);
        // Measures this process's CPU time over two seconds: under one second used means the
        // remaining link, whose peer is gone, is not spinning.
        var busy = System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime;
        Thread.Sleep(2000);
        Assert.True((System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime - busy).TotalMilliseconds < 1000);
        staying.Disconnect();
    }
}
