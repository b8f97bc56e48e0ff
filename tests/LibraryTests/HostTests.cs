using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

public class HostTests
{
    /// <summary>Runs in Host's application domain: clicks one item of the tray menu.</summary>
    static void ClickInHost()
    {
        var form = Application.OpenForms[0];
        var menu = (MenuItem)typeof(Host.Startup).GetField((string)AppDomain.CurrentDomain.GetData("item"),
            BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        // The tray shows once Host's start is done; a click before that would meet a half-made menu.
        var tray = (NotifyIcon)typeof(Host.Startup).GetField("systray", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        for (int i = 0; i < 300 && !tray.Visible; i++) Thread.Sleep(100);
        form.Invoke(new Action(() => menu.PerformClick()));
    }

    static void Click(AppDomain host, string item)
    {
        host.SetData("item", item);
        host.DoCallBack(ClickInHost);
    }

    [Fact]
    public void TrayMenuStartsStopsAndEndsTheMiddleware()
    {
        using (var standIn = new StandIn("--name Dock1"))
        {
            // Host reads its configuration from the current directory and its icons from its own.
            string dir = Path.Combine(Path.GetTempPath(), "host-" + standIn.Port);
            Directory.CreateDirectory(dir);
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            File.Copy(Path.Combine(bin, "aiconfig.xml"), Path.Combine(dir, "aiconfig.xml"), true);
            File.WriteAllText(Path.Combine(dir, "SELRALIO.xml"),
                File.ReadAllText(Path.Combine(bin, "SELRALIO.xml")).Replace(">2323<", ">" + standIn.Port + "<"));
            Environment.CurrentDirectory = dir;
            // Host loads its icons from the running executable's folder, in a test run the test host's.
            foreach (string icon in new[] { "gears.ico", "filters.ico" })
                if (!File.Exists(Path.Combine(Application.StartupPath, icon)))
                    File.Copy(Path.Combine(bin, icon), Path.Combine(Application.StartupPath, icon));

            var host = AppDomain.CreateDomain("Host", null, new AppDomainSetup { ApplicationBase = bin });
            var run = new Thread(() => host.ExecuteAssembly(Path.Combine(bin, "Host.exe")));
            run.Start();
            Assert.True(standIn.WaitFor("login alien: Welcome", 30000));
            Assert.True(standIn.WaitFor("set NotifyAddress = 127.0.0.1:23"));
            Click(host, "mnuEnd");
            Assert.True(standIn.WaitFor("session closed"));
            Click(host, "mnuStart");
            Assert.True(standIn.WaitFor("login alien: Welcome"));
            Click(host, "mnuExit");
            Assert.True(standIn.WaitFor("session closed"));
            Assert.True(run.Join(10000));
        }
    }
}
