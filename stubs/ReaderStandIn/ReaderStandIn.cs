// Stand-in for the RFID reader that nsVeldeRel drives, a device these machines lack. It speaks the
// reader's command protocol over TCP (127.0.0.1) or a serial device path, keeps its settings and
// tag list in memory, takes tag reads from standard input or a file ("TAGID ANTENNA" a line),
// sends notifications to NotifyAddress and, when asked, UDP heartbeats.
//   mono ReaderStandIn.exe [--port N] [--serial PATH] [--user U] [--password P] [--name NAME]
//                          [--tags FILE] [--heartbeat]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

class Tag
{
    public string Id; public int Ant; public int Count = 1; public DateTime Disc = DateTime.Now, Last = DateTime.Now;
}

class ReaderStandIn
{
    static readonly object Lock = new object();
    static Dictionary<string, string> Defaults, Settings, Saved;
    static readonly List<Tag> Tags = new List<Tag>();
    static string User = "alien", Password = "password";
    static bool Asleep;

    static void Main(string[] args)
    {
        var opt = new Dictionary<string, string>();
        for (int i = 0; i < args.Length; i++)
            opt[args[i].TrimStart('-')] = i + 1 < args.Length && !args[i + 1].StartsWith("--") ? args[++i] : "";
        int port = opt.ContainsKey("port") ? int.Parse(opt["port"]) : 0;
        if (opt.ContainsKey("user")) User = opt["user"];
        if (opt.ContainsKey("password")) Password = opt["password"];
        Defaults = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {"ReaderName", opt.ContainsKey("name") ? opt["name"] : "Reader1"}, {"ReaderType", "Stand-in RFID reader"},
            {"ReaderVersion", "1.0"}, {"ReaderNumber", "1"}, {"IPAddress", "127.0.0.1"}, {"CommandPort", port.ToString()},
            {"MACAddress", "00:00:00:00:00:01"}, {"ExternalInput", "0"}, {"Username", User}, {"Password", Password}, {"DHCP", "Off"},
            {"AutoMode", "Off"}, {"AutoStopTimer", "0"}, {"AntennaSequence", "0"}, {"MaxAntenna", "4"}, {"RFAttenuation", "0"},
            {"TagListFormat", "Text"}, {"TagListAntennaCombine", "On"}, {"PersistTime", "-1"},
            {"NotifyMode", "Off"}, {"NotifyAddress", ""}, {"NotifyFormat", "Text"}, {"NotifyTrigger", "Add"},
            {"NotifyHeader", "On"}, {"NotifyTime", "0"},
            {"HeartbeatAddress", "127.0.0.1"}, {"HeartbeatPort", "3988"}, {"HeartbeatTime", "30"},
        };
        Settings = new Dictionary<string, string>(Defaults, StringComparer.OrdinalIgnoreCase);
        Saved = new Dictionary<string, string>(Defaults, StringComparer.OrdinalIgnoreCase);

        if (port > 0)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Start(() => { while (true) { var c = listener.AcceptTcpClient(); Start(() => Serve(c.GetStream(), true)); } });
        }
        if (opt.ContainsKey("serial"))
            Start(() => Serve(new SerialPortFile(opt["serial"]), false));
        if (opt.ContainsKey("heartbeat"))
            Start(Heartbeats);
        Console.WriteLine("reader stand-in ready" + (port > 0 ? " on 127.0.0.1:" + port : ""));
        Feed(opt.ContainsKey("tags") ? new FollowedFile(opt["tags"]) : Console.In);
        Thread.Sleep(Timeout.Infinite);
    }

    static void Start(ThreadStart work)
    {
        new Thread(work) { IsBackground = true }.Start();
    }

    /// <summary>Reads one command a line (an optional \x01 before it) and answers each, ending in NUL.</summary>
    static void Serve(Stream s, bool login)
    {
        string user = null;
        bool loggedIn = !login;
        var line = new StringBuilder();
        try
        {
            int b;
            while ((b = s.ReadByte()) != -1)
            {
                if (b != '\n') { if (b != '\r' && b != 1) line.Append((char)b); continue; }
                string cmd = line.ToString().Trim();
                line.Clear();
                string reply;
                if (!loggedIn && user == null) { user = cmd; reply = "Password>"; }
                else if (!loggedIn)
                {
                    loggedIn = user == User && cmd == Password;
                    reply = loggedIn ? "Welcome " + user + "!" : "Invalid Username and/or Password";
                    Console.WriteLine("login " + user + ": " + reply);
                    user = null;
                }
                else reply = Execute(cmd);
                byte[] bytes = Encoding.ASCII.GetBytes(reply + "\r\n\0");
                s.Write(bytes, 0, bytes.Length);
                s.Flush();
                if (reply.EndsWith("Bye!")) break;
            }
        }
        catch (IOException) { }
        s.Close();
        Console.WriteLine("session closed");
    }

    static string Execute(string cmd)
    {
        string[] words = cmd.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
        string verb = words.Length > 0 ? words[0].ToLower() : "";
        string rest = words.Length > 1 ? words[1].Trim() : "";
        string value = rest.Contains("=") ? rest.Substring(rest.IndexOf('=') + 1).Trim() : "";
        lock (Lock)
        {
            switch (verb)
            {
                case "": return "";
                case "get":
                    if (rest.Equals("TagList", StringComparison.OrdinalIgnoreCase)) return TagList();
                    return Settings.ContainsKey(rest) ? rest + " = " + Settings[rest] : "Error 1: Unknown setting " + rest;
                case "set":
                    if (!rest.Contains("=")) return "Error 2: Set needs a value";
                    string name = rest.Substring(0, rest.IndexOf('=')).Trim();
                    Settings[name] = value;
                    Console.WriteLine("set " + name + " = " + value);
                    return name + " = " + value;
                case "i": case "info":
                    return string.Join("\r\n", Settings.Select(kv => kv.Key + " = " + kv.Value));
                case "save":
                    Saved = new Dictionary<string, string>(Settings, StringComparer.OrdinalIgnoreCase);
                    return "All settings have been saved.";
                case "reboot":
                    Settings = new Dictionary<string, string>(Saved, StringComparer.OrdinalIgnoreCase);
                    Tags.Clear();
                    // The session stays open and the saved settings and empty tag list take effect
                    // at once, whereas a real reader restarts and drops every connection.
                    return "Rebooting\r\nReady\r\n";
                case "factorysettings":
                    Settings = new Dictionary<string, string>(Defaults, StringComparer.OrdinalIgnoreCase);
                    Saved = new Dictionary<string, string>(Defaults, StringComparer.OrdinalIgnoreCase);
                    Tags.Clear();
                    return "Factory settings restored.\r\nReady\r\n";
                case "clear":
                    Tags.Clear();
                    return "Tag list has been cleared!";
                case "automodereset":
                    foreach (string k in Defaults.Keys.Where(k => k.StartsWith("Auto", StringComparison.OrdinalIgnoreCase)))
                        Settings[k] = Defaults[k];
                    return "All AutoMode settings have been reset!";
                case "automodetriggernow":
                    return Settings["AutoMode"].Equals("On", StringComparison.OrdinalIgnoreCase) ? "AutoMode triggered." : "Error 3: AutoMode is Off";
                case "notifynow":
                    return Notify("NOTIFYNOW", Tags) ? "Notification sent." : "Error 4: No NotifyAddress";
                case "sleep": case "wake":
                    Asleep = verb == "sleep";
                    return "All tags " + (Asleep ? "asleep" : "awake") + ".";
                case "verify": case "program": case "erase": case "lock": case "kill":
                    return TagCommand(verb, value);
                case "help":
                    return "Get X, Set X = v, I, Save, Reboot, FactorySettings, Clear TagList, AutoModeReset, AutoModeTriggerNow, " +
                           "NotifyNow, Sleep, Wake, Verify Tag, Program Tag = ID, Erase Tag, Lock Tag = P, Kill Tag = ID P, Q";
                case "q": case "quit":
                    return "Goodbye! Bye!";
                default:
                    return "Error 1: Command not understood: " + cmd;
            }
        }
    }

    /// <summary>The tag commands act on the tag seen last, the one in front of the antenna.</summary>
    static string TagCommand(string verb, string value)
    {
        // Tag commands work on the list's most recently seen tag and never on a tag found over the
        // air, so Program and Erase only rewrite that entry's ID in memory.
        Tag t = Asleep ? null : Tags.OrderBy(x => x.Last).LastOrDefault();
        if (verb == "kill")
        {
            // The word after the last space, the kill password, is dropped and any listed tag with
            // that ID is removed; a real reader kills a tag only with its right kill password.
            string id = value.Substring(0, Math.Max(0, value.LastIndexOf(' '))).Trim();
            return Tags.RemoveAll(x => x.Id == id) > 0 ? "Kill Tag = Success!" : "Error 5: No such tag";
        }
        if (t == null) return "Error 5: No tag found";
        if (verb == "program") t.Id = value;
        if (verb == "erase") t.Id = string.Join(" ", Enumerable.Repeat("0000", 4));
        // Nothing is marked locked here, so a later Program or Erase still rewrites this tag's ID,
        // unlike a locked tag on a real reader.
        if (verb == "lock") return "Lock Tag = " + t.Id + " locked";
        return "Tag:" + t.Id;
    }

    static string TagList()
    {
        if (Settings["TagListFormat"].Equals("XML", StringComparison.OrdinalIgnoreCase))
            return TagListXml(Tags).TrimEnd();
        return Tags.Count == 0 ? "(No Tags)" : string.Join("\r\n", Tags.Select(TagText));
    }

    static string Time(DateTime d) { return d.ToString("yyyy/MM/dd HH:mm:ss"); }

    static string TagText(Tag t)
    {
        return "Tag:" + t.Id + ", Disc:" + Time(t.Disc) + ", Last:" + Time(t.Last) + ", Count:" + t.Count + ", Ant:" + t.Ant;
    }

    static string TagXml(Tag t)
    {
        return "<TagID>" + t.Id + "</TagID><DiscoveryTime>" + Time(t.Disc) + "</DiscoveryTime><LastSeenTime>" + Time(t.Last) +
               "</LastSeenTime><Antenna>" + t.Ant + "</Antenna><ReadCount>" + t.Count + "</ReadCount>";
    }

    /// <summary>
    /// Each input line is one read: the tag's ID, then the antenna number. A read cycle lasts
    /// AutoStopTimer ms from its first read; the tags it adds go out in one notification at its end.
    /// </summary>
    static void Feed(TextReader input)
    {
        var reads = new System.Collections.Concurrent.BlockingCollection<string>();
        Start(() => { string l; while ((l = input.ReadLine()) != null) reads.Add(l); reads.CompleteAdding(); });
        foreach (string first in reads.GetConsumingEnumerable())
        {
            var added = new List<Tag>();
            DateTime end;
            lock (Lock) end = DateTime.Now.AddMilliseconds(Math.Max(0, int.Parse(Settings["AutoStopTimer"])));
            string line = first;
            do
            {
                line = line.Trim();
                if (line.Length == 0) continue;
                int sp = line.LastIndexOf(' ');
                int ant = 0;
                string id = sp > 0 && int.TryParse(line.Substring(sp + 1), out ant) ? line.Substring(0, sp) : line;
                lock (Lock)
                {
                    bool combine = Settings["TagListAntennaCombine"].Equals("On", StringComparison.OrdinalIgnoreCase);
                    Tag t = Tags.FirstOrDefault(x => x.Id == id && (combine || x.Ant == ant));
                    if (t != null) { t.Count++; t.Last = DateTime.Now; t.Ant = ant; continue; }
                    t = new Tag { Id = id, Ant = ant };
                    Tags.Add(t);
                    added.Add(t);
                }
            } while (reads.TryTake(out line, Math.Max(0, (int)(end - DateTime.Now).TotalMilliseconds)));
            lock (Lock)
                if (added.Count > 0 && Settings["NotifyMode"].Equals("On", StringComparison.OrdinalIgnoreCase) &&
                    Settings["NotifyTrigger"].IndexOf("Add", StringComparison.OrdinalIgnoreCase) >= 0)
                    Notify("TAGS ADDED", added);
        }
    }

    /// <summary>Opens a connection to NotifyAddress (host:port), sends one notification of the tags and closes it.</summary>
    static bool Notify(string reason, List<Tag> tags)
    {
        string address = Settings["NotifyAddress"];
        int colon = address.LastIndexOf(':');
        if (colon <= 0) return false;
        var s = Settings;
        string[] head = { "ReaderName", "ReaderType", "IPAddress", "CommandPort", "MACAddress" };
        // The trigger lines are the state of the external inputs when the notification goes out.
        string trigger = s["ExternalInput"];
        string msg;
        if (s["NotifyFormat"].Equals("XML", StringComparison.OrdinalIgnoreCase))
            msg = "#Alien Reader Notification Message\r\n<VeldeRel-Reader-Notification>\r\n" +
                  string.Concat(head.Select(k => "<" + k + ">" + s[k] + "</" + k + ">\r\n")) +
                  "<Time>" + Time(DateTime.Now) + "</Time>\r\n<Reason>" + reason + "</Reason>\r\n<StartTriggerLines>" + trigger +
                  "</StartTriggerLines>\r\n<StopTriggerLines>" + trigger + "</StopTriggerLines>\r\n" + TagListXml(tags) +
                  "</VeldeRel-Reader-Notification>\r\n\0";
        else
            msg = "#Alien Reader Notification Message\r\n" + string.Concat(head.Select(k => "#" + k + ": " + s[k] + "\r\n")) +
                  "#Time: " + Time(DateTime.Now) + "\r\n#Reason: " + reason + "\r\n#StartTriggerLines: " + trigger +
                  "\r\n#StopTriggerLines: " + trigger + "\r\n" +
                  string.Concat(tags.Select(t => TagText(t) + "\r\n")) + "#End of Notification Message\r\n\0";
        try
        {
            using (var c = new TcpClient(address.Substring(0, colon), int.Parse(address.Substring(colon + 1))))
            {
                byte[] bytes = Encoding.ASCII.GetBytes(msg);
                c.GetStream().Write(bytes, 0, bytes.Length);
            }
            Console.WriteLine("notified " + address + ": " + reason);
            return true;
        }
        catch (SocketException e)
        {
            Console.WriteLine("notify " + address + " failed: " + e.Message);
            return false;
        }
    }

    static string TagListXml(List<Tag> tags)
    {
        return "<VeldeRel-Tag-List>\r\n" + string.Concat(tags.Select(t => "<VeldeRel-Tag>" + TagXml(t) + "</VeldeRel-Tag>\r\n")) + "</VeldeRel-Tag-List>\r\n";
    }

    /// <summary>A UDP datagram every HeartbeatTime seconds to HeartbeatAddress:HeartbeatPort.</summary>
    static void Heartbeats()
    {
        var last = DateTime.MinValue;
        using (var udp = new UdpClient())
            while (true)
            {
                string msg, host; int port;
                lock (Lock)
                {
                    if ((DateTime.Now - last).TotalSeconds < int.Parse(Settings["HeartbeatTime"])) msg = null;
                    else msg = "<VeldeRel-Reader-Heartbeat>" + string.Concat(new[] { "ReaderName", "ReaderType", "IPAddress", "CommandPort", "HeartbeatTime", "MACAddress" }
                              .Select(k => "<" + k + ">" + Settings[k] + "</" + k + ">")) + "</VeldeRel-Reader-Heartbeat>";
                    host = Settings["HeartbeatAddress"]; port = int.Parse(Settings["HeartbeatPort"]);
                }
                if (msg != null)
                {
                    byte[] bytes = Encoding.ASCII.GetBytes(msg);
                    try { udp.Send(bytes, bytes.Length, host, port); } catch (SocketException) { }
                    last = DateTime.Now;
                }
                Thread.Sleep(100);
            }
    }
}

/// <summary>A serial device path (a pseudo-terminal) read and written as files.</summary>
class SerialPortFile : Stream
{
    readonly FileStream mIn, mOut;
    public SerialPortFile(string path)
    {
        mIn = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
        mOut = new FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
    }
    public override int Read(byte[] b, int o, int c) { return mIn.Read(b, o, c); }
    public override void Write(byte[] b, int o, int c) { mOut.Write(b, o, c); mOut.Flush(); }
    public override void Flush() { }
    public override bool CanRead { get { return true; } }
    public override bool CanWrite { get { return true; } }
    public override bool CanSeek { get { return false; } }
    public override long Length { get { throw new NotSupportedException(); } }
    public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
    public override long Seek(long o, SeekOrigin s) { throw new NotSupportedException(); }
    public override void SetLength(long v) { throw new NotSupportedException(); }
}

/// <summary>A file read line by line and followed as it grows, for tag reads given at run time.</summary>
class FollowedFile : TextReader
{
    readonly StreamReader mReader;
    public FollowedFile(string path)
    {
        mReader = new StreamReader(new FileStream(path, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite));
    }
    public override string ReadLine()
    {
        string line;
        while ((line = mReader.ReadLine()) == null) Thread.Sleep(200);
        return line;
    }
}
