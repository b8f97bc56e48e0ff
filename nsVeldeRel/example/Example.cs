// Example of the reader library: connects to a reader, logs in, prints the reader's name and its
// parsed tag list, then waits for one notification on a CAlienServer bound to 127.0.0.1:4000.
//   mono Example.exe HOST PORT [USER PASSWORD]      or      mono Example.exe COMn
using System;
using System.Threading;
using nsVeldeRel;

/// <summary>
/// Connects to a reader over serial or network, depending on the first argument, then logs in and
/// prints its name and tags. It then starts a local notification server before pointing the reader
/// at it, and blocks until the server's handler signals one notification. Every failure path before
/// the wait returns exit code 1.
/// </summary>
class Example
{
    const int NotifyPort = 4000;

    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.WriteLine("usage: Example HOST PORT [USER PASSWORD] | COMn");
            return 1;
        }
        var reader = new clsReader();
        // A first argument starting with COM in any case selects serial, with its digits as the
        // port, e.g. "COM3" gives 3; otherwise args[1] must hold the TCP port.
        if (args[0].StartsWith("COM", StringComparison.OrdinalIgnoreCase))
            reader.InitOnCom(int.Parse(args[0].Substring(3)));
        else
            reader.InitOnNetwork(args[0], int.Parse(args[1]));
        string result = reader.Connect();
        Console.WriteLine(result);
        if (result != "Connected")
            return 1;
        if (!reader.Login(args.Length > 2 ? args[2] : "alien", args.Length > 3 ? args[3] : "password"))
        {
            Console.WriteLine("Login failed");
            reader.Disconnect();
            return 1;
        }
        Console.WriteLine("Reader name: " + reader.ReaderName);
        PrintTags(reader.TagList);

        var server = new CAlienServer(NotifyPort, "127.0.0.1");
        var heard = new ManualResetEvent(false);
        // The handler sets heard, which releases the main thread waiting below.
        server.ServerMessageReceived += msg =>
        {
            NotifyInfo ni;
            AlienUtils.ParseNotification(msg, out ni);
            Console.WriteLine("Notification from " + ni.ReaderName + " (" + ni.Reason + ")");
            PrintTags(ni.TagList);
            heard.Set();
        };
        // The server is listening before the reader is given its address.
        server.StartListening();
        reader.NotifyAddress = "127.0.0.1:" + NotifyPort;
        reader.NotifyMode = "On";
        Console.WriteLine("Waiting for a notification on 127.0.0.1:" + NotifyPort + " ...");
        // This waits with no timeout.
        heard.WaitOne();
        server.StopListening();
        reader.Disconnect();
        return 0;
    }

    static void PrintTags(string tagList)
    {
        TagInfo[] tags;
        AlienUtils.ParseTagList(tagList, out tags);
        PrintTags(tags);
    }

    static void PrintTags(ITagInfo[] tags)
    {
        // A null array prints "0 tag(s)" and no tag lines.
        Console.WriteLine((tags == null ? 0 : tags.Length) + " tag(s)");
        if (tags != null)
            foreach (ITagInfo t in tags)
                Console.WriteLine("  " + t.TagID + "  antenna " + t.Antenna + "  count " + t.ReadCount);
    }
}
