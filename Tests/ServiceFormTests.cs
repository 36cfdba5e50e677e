/*
 * Runs the IMAP IDLE service form against the shared test servers and checks what it logs, shows
 * and writes back to the registry. Every test gets a reset registry holding working account
 * settings and a listener that records all Debug output. Forms are created and shown on Env's
 * single UI thread and are recorded, so that Dispose can close each one and wait for its client
 * thread. Most checks wait on counts of log phrases, because the sessions run on their own threads
 * and only the log shows their progress.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ImapHelper;
using ImapIdleService;
using Microsoft.Win32;
using OpenNETCF.Security.Cryptography;
using Xunit;

public class ServiceFormTests : IClassFixture<Servers>, IDisposable
{
    /// <summary>Everything that PrintMessage logs, since the log box keeps only its newest 5000 characters.</summary>
    class Capture : TraceListener
    {
        public readonly StringBuilder Text = new StringBuilder();
        public override void Write(string message) { lock (Text) Text.Append(message); }
        public override void WriteLine(string message) { Write(message + "\n"); }
    }

    readonly Servers servers;
    readonly Capture capture = new Capture();
    readonly List<ServiceForm> forms = new List<ServiceForm>();

    /// <summary>
    /// xUnit creates one Servers for the whole class but runs this constructor before each test, so
    /// every test starts with fresh settings and an empty capture.
    /// </summary>
    public ServiceFormTests(Servers servers)
    {
        this.servers = servers;
        Env.Reset();
        Settings("alicepw");
        Debug.Listeners.Add(capture);
    }

    /// <summary>Closes the forms and waits for their sessions, so that none is torn down while the next starts.</summary>
    public void Dispose()
    {
        foreach (ServiceForm form in forms)
        {
            // A form that a test has already closed or exited is skipped; Close runs on the UI
            // thread that created the form.
            Env.OnUi(() => { if (!form.IsDisposed) form.Close(); });
            // The field can still be null for a form that never started a session, hence the
            // null-conditional and the bounded wait.
            Env.Field<Thread>(form, "_clientThread")?.Join(10000);
        }
        Debug.Listeners.Remove(capture);
    }

    /// <summary>The settings as EmailSchedulerSettings' Options and the scheduler write them.</summary>
    void Settings(string password)
    {
        Registry.SetValue(Env.Key, "IMAPIDLE", "True");
        Registry.SetValue(Env.Key, "IMAPRunning", "True");
        Registry.SetValue(Env.Key, "IMAPAccountName", "Office IMAP");
        Registry.SetValue(Env.Key, "ServerAddress", "127.0.0.1");
        Registry.SetValue(Env.Key, "IMAPPort", servers.ImapPort.ToString());
        // User name and password are stored encrypted with ProtectedData for the current user, as
        // binary values.
        Registry.SetValue(Env.Key, "UserName", ProtectedData.Protect(Encoding.ASCII.GetBytes("alice"), null, DataProtectionScope.CurrentUser), RegistryValueKind.Binary);
        Registry.SetValue(Env.Key, "Password", ProtectedData.Protect(Encoding.ASCII.GetBytes(password), null, DataProtectionScope.CurrentUser), RegistryValueKind.Binary);
    }

    ServiceForm Start()
    {
        ServiceForm form = null;
        // Invoke blocks until the delegate has run, so form is assigned before it is added to the
        // list.
        Env.OnUi(() =>
        {
            form = new ServiceForm();
            form.Show();
        });
        forms.Add(form);
        return form;
    }

    ServiceForm StartConnected()
    {
        // Counting first keeps an earlier form's Connected line in the same test from ending the
        // wait.
        int before = Count("Current Status Changed to: Connected");
        ServiceForm form = Start();
        Env.Until(() => Count("Current Status Changed to: Connected") > before);
        return form;
    }

    /// <summary>The log with PrintMessage's line breaks undone.</summary>
    string Log
    {
        // For example, "LOGIN was\r\n   rejected" becomes "LOGIN was rejected", so a wrapped
        // phrase still matches.
        get { lock (capture.Text) return Regex.Replace(capture.Text.ToString(), "\r\n +", " "); }
    }

    int Count(string text)
    {
        // Escaping makes characters such as '.' and '/' match literally.
        return Regex.Matches(Log, Regex.Escape(text)).Count;
    }

    [Fact]
    public void StartsConnectedAndHandsNewMailToTheMailProgram()
    {
        ServiceForm form = StartConnected();
        Assert.Contains("Network OK", Log);
        Assert.Contains("Logged in", Log);
        Env.OnUi(() => Assert.Contains("Network OK", form.Controls["textBoxMessages"].Text));
        Assert.False(form.Visible);

        // The file is written in tmp and then moved into new, so the server never sees a
        // half-written message.
        servers.NewMail();
        Env.Until(() => Count("Starting send/receive") == 2 && form.labelCurrentStatus.Text == "Connected");
        Assert.Equal(2, Count("Current Status Changed to: GotNewMail"));
    }

    [Fact]
    public void AWrongPasswordGivesUpAfterThreeRetries()
    {
        Settings("wrong");
        ServiceForm form = Start();
        // The one-second pause lets any further retry show up before the count is checked: the
        // first attempt plus three retries gives four rejections.
        Env.Until(() => Log.Contains("You might check your login/connection settings."));
        Thread.Sleep(1000);
        Assert.True(Count("Connection was lost: LOGIN was rejected") == 4, Log);
        Assert.Equal("Disconnected", form.labelCurrentStatus.Text);
    }

    [Fact]
    public void ALostConnectionReconnectsAndLowersTheTimeout()
    {
        Registry.SetValue(Env.Key, "TimeoutValue", "10");
        ServiceForm form = StartConnected();
        // Dropping the connection from the test thread counts as a lost connection, so the stored
        // timeout drops from 10 to 9.
        Env.Field<ImapClient>(form, "_imapClient").Disconnect();
        Env.Until(() => Count("Starting send/receive") == 2 && form.labelCurrentStatus.Text == "Connected");
        Assert.True(Env.Read("TimeoutValue") == "9", Log);
    }

    [Fact]
    public void TheTimeoutDefaultsToEightAndStaysFromTwoToThirty()
    {
        // This form is never shown or connected, so it can be created and disposed on the test
        // thread.
        using (ServiceForm form = new ServiceForm())
        {
            // Settings write no TimeoutValue, so this reads the default; 31 is clamped to 30 and 1
            // to 2.
            Assert.Equal(8, Env.Call(form, "getTimeoutValue"));
            Env.Call(form, "setTimeoutValue", 31);
            Assert.Equal(30, Env.Call(form, "getTimeoutValue"));
            Env.Call(form, "setTimeoutValue", 1);
            Assert.Equal(2, Env.Call(form, "getTimeoutValue"));
        }
    }

    [Fact]
    public void LongMessagesBreakAtTheLastSpaceOrAfter33Characters()
    {
        using (ServiceForm form = new ServiceForm())
        {
            string a = new string('a', 20), b = new string('b', 29), c = new string('c', 33);
            // Runs off the test thread and is bounded by five seconds, so a hang fails the test
            // instead of stalling the run.
            Task print = Task.Run(() =>
            {
                Env.Call(form, "PrintMessage", a + " " + b, "test");
                Env.Call(form, "PrintMessage", c + c + "cccc", "test");
            });
            Assert.True(print.Wait(5000));
            string[] lines = form.Controls["textBoxMessages"].Text.Split(new[] { "\r\n" }, StringSplitOptions.None);
            Assert.Equal(new[] { "   " + c, "  " + c, "  cccc" }, new ArraySegment<string>(lines, 1, 3));
            Assert.Equal(new[] { "   " + a, "   " + b }, new ArraySegment<string>(lines, 5, 2));
        }
    }

    [Fact]
    public void TheMenuConfirmsReconnectsHidesShowsAndExits()
    {
        ServiceForm form = StartConnected();
        ImapClient first = Env.Field<ImapClient>(form, "_imapClient");
        MenuItem options = form.Menu.MenuItems[0];
        // The items used are: 1 resets IDLE on the open socket, 2 starts a new session, and 0
        // exits.
        Env.OnUi(() => options.MenuItems[1].PerformClick());
        Env.Until(() => Log.Contains("Socket returned OK, resetting IDLE") && Log.Contains("OK Idle completed"));

        Env.OnUi(() => options.MenuItems[2].PerformClick());
        Env.Until(() => Count("New Session Started") >= 2 && Count("Starting send/receive") >= 2);

        Env.OnUi(() => Env.Call(form, "_notifyIcon_MouseDown", null, null));
        Assert.True(form.Visible);
        Env.OnUi(() => form.Menu.MenuItems[1].PerformClick());
        Assert.False(form.Visible);

        Env.OnUi(() => options.MenuItems[0].PerformClick());
        Env.Until(() => form.IsDisposed);
        Assert.Contains("Program is now exiting", Log);
        // Neither the reconnect nor the exit counts as a lost connection or starts another session.
        Thread.Sleep(1000);
        // The wait lets any stray session start first; exactly two sessions means neither the
        // reconnect nor the exit was taken for a lost connection. The absent TimeoutValue shows
        // that no lowering happened either.
        Assert.Equal(2, Count("New Session Started"));
        Assert.Null(Env.Read("TimeoutValue"));
        Assert.False(first.SocketStatus());
    }

    [Fact]
    public void TheMinuteCheckClosesTheServiceWhenItIsNoLongerScheduledOrSetUp()
    {
        ServiceForm form = StartConnected();
        // The tick returns whether the service may keep running, and it closes the form when the
        // answer is false.
        Assert.True((bool)Env.Call(form, "_StatusTimer_Tick"));
        Assert.Contains("Systems Check OK", Log);
        Registry.SetValue(Env.Key, "IMAPRunning", "False");
        Assert.False((bool)Env.Call(form, "_StatusTimer_Tick"));
        Env.Until(() => form.IsDisposed);

        Registry.SetValue(Env.Key, "IMAPRunning", "True");
        form = StartConnected();
        // Deleting the whole tree gives a different message from deleting only IMAPRunning below,
        // and each case gets its own freshly connected form.
        Registry.CurrentUser.DeleteSubKeyTree("Software\\SyteRia");
        Assert.False((bool)Env.Call(form, "_StatusTimer_Tick"));
        Env.Until(() => form.IsDisposed);
        Assert.Contains("Registry not setup, Please run the Email Settings program", Log);

        // Settings has to be rewritten because the tree deletion removed it.
        Settings("alicepw");
        form = StartConnected();
        Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings", true).DeleteValue("IMAPRunning");
        Assert.False((bool)Env.Call(form, "_StatusTimer_Tick"));
        Env.Until(() => form.IsDisposed);
        Assert.Contains("Registry not setup, make sure you run Email Settings", Log);
    }

    [Fact]
    public void WithDebugOnTheLogGoesToDebugTxt()
    {
        string path = Path.Combine(Env.Bin, "debug.txt");
        File.Delete(path);
        Registry.SetValue(Env.Key, "debug", "True");
        StartConnected();
        // FileShare.ReadWrite lets the test open the file even if a writer still has it open.
        using (StreamReader reader = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
        {
            Assert.Contains("Setting up the client", reader.ReadToEnd());
        }
    }

    [Fact]
    public void WindowMessagesAreLoggedAndTodayRedrawsRefreshTheStatus()
    {
        ServiceForm form = StartConnected();
        MyMessageWindow window = Env.Field<MyMessageWindow>(form, "_messageWindow");
        foreach (int msg in new[] { 49151, 49152, 49161, 49162 })
        {
            Env.OnUi(() => Env.Call(window, "WndProc", new Microsoft.WindowsCE.Forms.Message { Msg = msg }));
        }
        // Each of the four messages is logged, but only two of them count as redraws.
        Assert.Equal(4, Count("Message: 491"));
        Assert.Equal(2, Count("Today Screen Redraw"));
        // A window that nobody listens to yet, as while it is created.
        Env.Call(new MyMessageWindow(), "WndProc", new Microsoft.WindowsCE.Forms.Message { Msg = 49152 });
    }

    [Fact]
    public void TheSendBoxIssuesARawCommand()
    {
        ServiceForm form = StartConnected();
        Env.OnUi(() => Env.Call(form, "buttonSend_Click", null, null));
        // The completion line shows that the command went out over the live session and got a
        // reply.
        Env.Until(() => Log.Contains("OK NOOP completed"));
    }
}
