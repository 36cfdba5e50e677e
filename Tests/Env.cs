using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using Xunit;

// What the tests share: a clean registry and device store, reflection, dialogs and waiting.
static class Env
{
    public const string Key = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
    public const string Imap = "{8F1D6A2C-3B4E-4C5D-9E6F-7A8B9C0D1E2F}";
    public const string Pop = "{1A2B3C4D-5E6F-4A7B-8C9D-0E1F2A3B4C5D}";
    public static readonly string Bin = Path.GetDirectoryName(typeof(Env).Assembly.Location);
    public static readonly string Stubs = Path.Combine(Bin, "..", "stubs");

    private static readonly Control ui = StartUi();

    private static Control StartUi()
    {
        Control control = null;
        ManualResetEvent ready = new ManualResetEvent(false);
        Thread thread = new Thread(() =>
        {
            control = new Control();
            control.CreateControl();
            ready.Set();
            Application.Run();
        });
        thread.IsBackground = true;
        thread.Start();
        ready.WaitOne();
        return control;
    }

    /// <summary>Runs on the one thread that holds the services' windows: Mono's text boxes share caches that one thread at a time may use.</summary>
    public static void OnUi(Action act)
    {
        ui.Invoke((MethodInvoker)(() => act()));
    }

    /// <summary>The processes whose command line names this program.</summary>
    public static Process[] Running(string exe)
    {
        return Process.GetProcesses().Where(p =>
        {
            try { return File.ReadAllText("/proc/" + p.Id + "/cmdline").Contains(exe); }
            catch (Exception) { return false; }
        }).ToArray();
    }

    public static void Reset()
    {
        Registry.CurrentUser.DeleteSubKeyTree("Software\\SyteRia", false);
        File.Copy(Path.Combine(Stubs, "devicestore.xml"), Path.Combine(Bin, "devicestore.xml"), true);
    }

    /// <summary>
    /// Reads what the programs wrote: Mono keeps a key's values while a handle to it is open, and the
    /// static calls leave a write and a read handle open.
    /// </summary>
    public static string Read(string name)
    {
        RegistryKey settings = Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings", true);
        settings.Flush();
        settings.Close();
        using (settings = Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings"))
        {
            return (string)settings.GetValue(name);
        }
    }

    /// <summary>An account's settings as Save writes them, in slot i.</summary>
    public static void Slot(int i, string guid, string start, string end, string include)
    {
        string key = Key + "\\" + i;
        Registry.SetValue(key, "GUID", guid);
        Registry.SetValue(key, "StartLinger", start);
        Registry.SetValue(key, "EndLinger", end);
        Registry.SetValue(key, "Include", include);
    }

    public static string Linger(string guid)
    {
        XmlDocument store = new XmlDocument();
        store.Load(Path.Combine(Bin, "devicestore.xml"));
        return store.SelectSingleNode("//characteristic[@type='" + guid + "']/parm[@name='LINGER']/@value").Value;
    }

    /// <summary>Calls a private member; target is the object, or the type for a static one.</summary>
    public static object Call(object target, string name, params object[] args)
    {
        Type type = target as Type ?? target.GetType();
        BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
        return type.GetMethod(name, flags).Invoke(target is Type ? null : target, args);
    }

    public static T Field<T>(object target, string name)
    {
        return (T)target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
    }

    /// <summary>
    /// Calls open, which shows a dialog with this title, and acts on the dialog from another thread on the
    /// dialog's own thread; a failure there closes the dialog and is thrown here.
    /// </summary>
    public static void Dialog(string title, Action open, Action<Form> act)
    {
        Exception error = null;
        Thread t = new Thread(() =>
        {
            Form form = null;
            try
            {
                Until(() => (form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Text == title && f.Visible)) != null);
                form.Invoke((MethodInvoker)(() => act(form)));
            }
            catch (Exception e)
            {
                error = e;
                form?.Invoke((MethodInvoker)form.Close);
            }
        });
        t.Start();
        open();
        t.Join();
        if (error != null)
            throw error;
    }

    public static void Until(Func<bool> done, int seconds = 20)
    {
        DateTime end = DateTime.Now.AddSeconds(seconds);
        while (!Try(done))
        {
            Assert.True(DateTime.Now < end, "timed out");
            Thread.Sleep(100);
        }
    }

    private static bool Try(Func<bool> done)
    {
        try { return done(); }
        catch (Exception) { return false; }
    }

    public static int FreePort()
    {
        TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    public static string Run(string file, string args)
    {
        Process p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true });
        string output = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        return output.Trim();
    }
}

/// <summary>The stand-in servers: Dovecot with user alice, and the web responder that http_proxy points at.</summary>
public class Servers : IDisposable
{
    public readonly string Dir = Path.Combine(Path.GetTempPath(), "es-imap-" + Guid.NewGuid().ToString("N").Substring(0, 8));
    public readonly int ImapPort;
    private readonly Process web;

    public Servers()
    {
        ImapPort = int.Parse(Env.Run("bash", Path.Combine(Env.Stubs, "imapserver.sh") + " " + Dir));
        int webPort = Env.FreePort();
        web = Process.Start(new ProcessStartInfo("python3", Path.Combine(Env.Stubs, "webresponder.py") + " " + webPort) { UseShellExecute = false });
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + webPort);
        Env.Until(() => { try { new TcpClient("127.0.0.1", webPort).Close(); return true; } catch (SocketException) { return false; } });
    }

    public void NewMail()
    {
        string maildir = Path.Combine(Dir, "mail/alice/Maildir/");
        string name = Guid.NewGuid().ToString("N");
        File.WriteAllText(maildir + "tmp/" + name, "Subject: test\r\n\r\nhello\r\n");
        File.Move(maildir + "tmp/" + name, maildir + "new/" + name);
    }

    public void Dispose()
    {
        Env.Run("bash", Path.Combine(Env.Stubs, "imapserver.sh") + " " + Dir + " stop");
        web.Kill();
    }
}
