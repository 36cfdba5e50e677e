/*
 * Tests for the settings form. Each test drives the form on the UI thread through Env.OnUi and
 * reaches private controls and methods by name through Env.Field and Env.Call. Saved values are
 * seeded and checked in the registry under Env.Key. Saving should write the schedule and start
 * EmailSchedulerService.exe, and a later LastChange value should make that process exit. The
 * Options dialog should write the values that connSettings.loadsettings reads back.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using EmailSchedulerSettings;
using ImapIdleService;
using Microsoft.Win32;
using Xunit;

public class SettingsTests
{
    public SettingsTests()
    {
        // xUnit builds a new instance for every test, so Env.Reset runs before each one.
        Env.Reset();
    }

    static AccountControl[] Accounts(Form1 form)
    {
        // Cast throws if panel1 holds any child that is not an AccountControl; the array keeps the
        // panel's control order, which the tests index as account 0 and 1.
        return Env.Field<Panel>(form, "panel1").Controls.Cast<AccountControl>().ToArray();
    }

    [Fact]
    public void ListsTheAccountsWithTheSettingsSavedForEach()
    {
        Registry.SetValue(Env.Key, "StartTime", "07:30:00");
        Registry.SetValue(Env.Key, "EndTime", "18:00:00");
        Registry.SetValue(Env.Key, "StartTimeWE", "10:00:00");
        Registry.SetValue(Env.Key, "EndTimeWE", "12:15:00");
        Env.Slot(0, Env.Imap, "30", "1440", "True");
        // Slot 1 belongs to an account that is no longer the second one.
        Env.Slot(1, "{00000000-0000-0000-0000-000000000000}", "5", "60", "True");
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            AccountControl[] accounts = Accounts(form);
            Assert.Equal(new[] { "Office IMAP", "Home POP" }, accounts.Select(a => a.cbAccountName.Text));
            Assert.True(accounts[0].cbAccountName.Checked);
            Assert.Equal(4, accounts[0].comStart.SelectedIndex);
            Assert.Equal(8, accounts[0].comEndLinger.SelectedIndex);
            // The GUID in slot 1 does not match the second account, so that account should show
            // nothing saved: unchecked, with no start index.
            Assert.False(accounts[1].cbAccountName.Checked);
            Assert.Equal(-1, accounts[1].comStart.SelectedIndex);
            Assert.Equal(new TimeSpan(7, 30, 0), Env.Field<DateTimePicker>(form, "dtpStart").Value.TimeOfDay);
            Assert.Equal(new TimeSpan(12, 15, 0), Env.Field<DateTimePicker>(form, "dtpEndWE").Value.TimeOfDay);
            form.Dispose();
        });
    }

    [Fact]
    public void EachIntervalIsSavedInMinutesAndShownAgainAtItsPlace()
    {
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            AccountControl account = Accounts(form)[0];
            // The position of each value in this array is the combo index the form must use, both
            // when reading StartLinger and EndLinger and when getIndex maps minutes back to an
            // index.
            string[] minutes = { "0", "5", "10", "15", "30", "60", "120", "240", "1440" };
            for (int i = 0; i < minutes.Length; i++)
            {
                account.comStart.SelectedIndex = i;
                account.comEndLinger.SelectedIndex = i;
                Assert.Equal(minutes[i], account.StartLinger);
                Assert.Equal(minutes[i], account.EndLinger);
                Assert.Equal(i, Env.Call(form, "getIndex", minutes[i]));
            }
            // A value missing from the list, such as 7, should give -1.
            Assert.Equal(-1, Env.Call(form, "getIndex", "7"));
            form.Dispose();
        });
    }

    [Fact]
    public void SaveWritesTheScheduleAndStartsTheScheduler()
    {
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            form.Show();
            // These pickers cover a whole day: 00:00 to 23:59:59, which the assertions at 87 and
            // 88 expect as strings.
            Env.Field<DateTimePicker>(form, "dtpStart").Value = DateTime.Today;
            Env.Field<DateTimePicker>(form, "dtpEndTime").Value = DateTime.Today.AddDays(1).AddSeconds(-1);
            Env.Field<DateTimePicker>(form, "dtpStartWE").Value = DateTime.Today;
            Env.Field<DateTimePicker>(form, "dtpEndWE").Value = DateTime.Today.AddDays(1).AddSeconds(-1);
            AccountControl account = Accounts(form)[0];
            account.cbAccountName.Checked = true;
            // Index 3 is "15" minutes, the value checked under subkey 0.
            account.comStart.SelectedIndex = 3;
            account.comEndLinger.SelectedIndex = 8;
            // The first menu item saves, and the form should then be disposed.
            form.Menu.MenuItems[0].PerformClick();
            Assert.True(form.IsDisposed);
        });
        Assert.Equal("00:00:00", Env.Read("StartTime"));
        Assert.Equal("23:59:59", Env.Read("EndTimeWE"));
        Assert.Equal(Env.Imap, Registry.GetValue(Env.Key + "\\0", "GUID", null));
        Assert.Equal("15", Registry.GetValue(Env.Key + "\\0", "StartLinger", null));
        // Account 1 was never checked, so its slot records Include as "False".
        Assert.Equal("False", Registry.GetValue(Env.Key + "\\1", "Include", null));

        // The scheduler that Save started applies the start setting to the included account only.
        Env.Until(() => Env.Linger(Env.Imap) == "15");
        Assert.Equal("0", Env.Linger(Env.Pop));

        // A later Save makes it exit at its next minute check.
        System.Diagnostics.Process scheduler = Env.Running("EmailSchedulerService.exe").Single();
        Registry.SetValue(Env.Key, "LastChange", "later");
        // The 70-second wait leaves margin over the one-minute check interval.
        Assert.True(scheduler.WaitForExit(70000));
    }

    [Fact]
    public void CancelClosesWithoutWriting()
    {
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            form.Show();
            form.Menu.MenuItems[1].PerformClick();
            Assert.True(form.IsDisposed);
        });
        // Cancel must not create the settings key at all.
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings"));
    }

    [Fact]
    public void HelpShowsItsText()
    {
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            form.Show();
            bool shown = false;
            // The flag proves the handler really received a dialog titled Help before it closed
            // it.
            Env.Dialog("Help", Env.Field<Button>(form, "button1").PerformClick, box => { shown = true; box.Close(); });
            Assert.True(shown);
            form.Close();
        });
    }

    static void Options(Form1 form, Action<frmSetup> act)
    {
        // The dialog titled Options must be a frmSetup, or the cast throws.
        Env.Dialog("Options", Env.Field<Button>(form, "btnSetup").PerformClick, dialog => act((frmSetup)dialog));
    }

    [Fact]
    public void OptionsWriteWhatTheIdleServiceReads()
    {
        Env.OnUi(() =>
        {
            Form1 form = new Form1();
            form.Show();
            Options(form, dialog =>
            {
                // Nothing saved yet: Monday to Friday use the weekday times.
                Assert.Equal("0111110", dialog.strDaysOfWeek);
                Assert.Equal(new[] { "Office IMAP" }, dialog.comboBoxAccounts.Items.Cast<AccountControl>().Select(a => a.GetAccountName));
                Assert.Equal("127.0.0.1", dialog.textBoxServerAddress.Text);
                Assert.Equal("alice", dialog.textBoxUserName.Text);
                ((CheckBox)dialog.Controls["checkBoxSaturday"]).Checked = true;
                dialog.checkBoxEnableIMAP.Checked = true;
                // The accented character checks that the password survives the round trip through
                // connSettings.
                dialog.textBoxPassword.Text = "alicepwé";
                dialog.Menu.MenuItems[0].PerformClick();
            });
            // Monday to Friday occupy positions 1 to 5, so ticking Saturday sets position 6.
            Assert.Equal("0111111", Env.Read("DaysOfWeek"));
            connSettings settings = new connSettings();
            Assert.True(settings.loadsettings());
            Assert.Equal("alice", settings.username);
            Assert.Equal("alicepwé", settings.password);
            // The test expects port 993 even though it never sets a port.
            Assert.Equal(993, settings.port);
            Assert.Equal("Office IMAP", settings.mailBoxName);
            Assert.Equal("True", Env.Read("HideForm"));

            // With IMAP off only the days and the flag are written.
            Registry.CurrentUser.CreateSubKey("Software\\SyteRia\\ES Settings").DeleteValue("ServerAddress");
            Options(form, dialog =>
            {
                Assert.Equal("0111111", dialog.strDaysOfWeek);
                ((CheckBox)dialog.Controls["checkBoxMonday"]).Checked = false;
                dialog.Menu.MenuItems[0].PerformClick();
            });
            // Clearing Monday turns position 1 to 0.
            Assert.Equal("0011111", Env.Read("DaysOfWeek"));
            Assert.Equal("False", Env.Read("IMAPIDLE"));
            // This Save should not write ServerAddress back.
            Assert.Null(Env.Read("ServerAddress"));
            Assert.False(new connSettings().loadsettings());
            form.Close();
        });
    }
}
