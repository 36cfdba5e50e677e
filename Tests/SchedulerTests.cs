/*
 * Tests the scheduler's Program through reflection, and once as a running process. Each test
 * starts from an empty settings key and a fresh device store, then writes times, accounts and IDLE
 * flags the way Save writes them. It then checks which window applies, which LINGER values reach
 * the store, and what becomes of IMAPRunning and the IDLE service.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Xunit;

public class SchedulerTests
{
    /// <summary>
    /// Loaded by name so that Env.Call can reach the private static members; a Type target makes
    /// Env.Call invoke them with no instance.
    /// </summary>
    static readonly Type Program = Type.GetType("EmailSchedulerService.Program, EmailSchedulerService");

    public SchedulerTests()
    {
        Env.Reset();
    }

    static void Times(string start, string end, string startWE, string endWE)
    {
        Registry.SetValue(Env.Key, "StartTime", start);
        Registry.SetValue(Env.Key, "EndTime", end);
        Registry.SetValue(Env.Key, "StartTimeWE", startWE);
        Registry.SetValue(Env.Key, "EndTimeWE", endWE);
    }

    /// <summary>
    /// day counts from Sunday, so 1 is a Monday and 6 a Saturday.
    /// </summary>
    static bool StartApplies(int day, int hour, int minute, int second)
    {
        // 2026-12-13 is a Sunday.
        return (bool)Env.Call(Program, "StartApplies", new DateTime(2026, 12, 13 + day, hour, minute, second));
    }

    [Fact]
    public void InsideTheWindowTheStartSettingsApplyAndTheIdleServiceStarts()
    {
        // Both windows cover the whole day except its last second, so the scheduler's first pass
        // applies the start settings.
        Times("00:00:00", "23:59:59", "00:00:00", "23:59:59");
        Env.Slot(0, Env.Imap, "5", "1440", "True");
        Registry.SetValue(Env.Key, "IMAPIDLE", "True");
        Process scheduler = Process.Start(Path.Combine(Env.Bin, "EmailSchedulerService.exe"));
        try
        {
            Env.Until(() => Env.Linger(Env.Imap) == "5");
            Env.Until(() => Env.Running("ImapIdleService.exe").Length == 1);
            Env.Until(() => Env.Read("IMAPRunning") == "True");
        }
        finally
        {
            // The scheduler only exits when LastChange changes, so it is killed here.
            scheduler.Kill();
            foreach (Process service in Env.Running("ImapIdleService.exe"))
                service.Kill();
        }
    }

    [Fact]
    public void DaysOfWeekChoosesTheWeekdayOrWeekendWindowWithItsStartInAndItsEndOut()
    {
        // With DaysOfWeek unset, Monday uses the 08:00 to 17:00 times, so 08:00:00 is in and
        // 17:00:00 is out. Saturday uses 10:00 to 12:00, so 09:00 is out and 11:59:59 is in.
        Times("08:00:00", "17:00:00", "10:00:00", "12:00:00");
        Assert.True(StartApplies(1, 8, 0, 0));
        Assert.False(StartApplies(1, 7, 59, 59));
        Assert.False(StartApplies(1, 17, 0, 0));
        Assert.False(StartApplies(6, 9, 0, 0));
        Assert.True(StartApplies(6, 11, 59, 59));

        // Saturday now takes the week times and Monday the weekend ones, so 09:00 flips on both
        // days.
        Registry.SetValue(Env.Key, "DaysOfWeek", "1000001");
        Assert.True(StartApplies(6, 9, 0, 0));
        Assert.False(StartApplies(1, 9, 0, 0));
    }

    [Fact]
    public void EmptySettingsAndAccountsNotIncludedAreLeftAlone()
    {
        Env.Slot(0, Env.Imap, "5", "", "True");
        Env.Slot(1, Env.Pop, "5", "30", "False");
        // Slot 0 has no end setting and slot 1 is not included, so both keep the copied store's
        // values.
        Env.Call(Program, "Apply", false);
        Assert.Equal("60", Env.Linger(Env.Imap));
        Assert.Equal("0", Env.Linger(Env.Pop));
        Env.Call(Program, "Apply", true);
        Assert.Equal("5", Env.Linger(Env.Imap));
    }

    [Fact]
    public void TheIdleServiceIsStoppedOutsideTheWindowAndNotStartedTwice()
    {
        Registry.SetValue(Env.Key, "IMAPIDLE", "True");
        Registry.SetValue(Env.Key, "IMAPRunning", "True");
        // IMAPRunning already reads True, so no second service starts.
        Env.Call(Program, "Apply", true);
        Assert.Empty(Env.Running("ImapIdleService.exe"));
        Assert.Equal("True", Env.Read("IMAPRunning"));
        Env.Call(Program, "Apply", false);
        Assert.Equal("False", Env.Read("IMAPRunning"));
    }
}
