using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

// The tests share the reader library's static state, the current directory and port 23: one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>Runs the reader stand-in as its own process on a free loopback port.</summary>
public sealed class StandIn : IDisposable
{
    public readonly int Port = FreePort();
    readonly Process mProcess;

    public StandIn(string extra = "")
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReaderStandIn.exe");
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" --port " + Port + " --user alien --password password " + extra)
        { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
        mProcess = Process.Start(psi);
        mProcess.StandardOutput.ReadLine();
        Lines = new System.Collections.Concurrent.BlockingCollection<string>();
        new Thread(() => { string l; while ((l = mProcess.StandardOutput.ReadLine()) != null) Lines.Add(l); }) { IsBackground = true }.Start();
    }

    /// <summary>What the stand-in prints after its start line.</summary>
    public readonly System.Collections.Concurrent.BlockingCollection<string> Lines;

    /// <summary>Waits for a line the stand-in prints that holds the text.</summary>
    public bool WaitFor(string text, int ms = 15000)
    {
        string line;
        var until = DateTime.Now.AddMilliseconds(ms);
        while (Lines.TryTake(out line, Math.Max(0, (int)(until - DateTime.Now).TotalMilliseconds)))
            if (line.Contains(text)) return true;
        return false;
    }

    public void Feed(string tagAndAntenna)
    {
        mProcess.StandardInput.WriteLine(tagAndAntenna);
        mProcess.StandardInput.Flush();
        Thread.Sleep(200);
    }

    public static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    public void Dispose()
    {
        if (!mProcess.HasExited) mProcess.Kill();
        mProcess.WaitForExit(5000);
    }
}
