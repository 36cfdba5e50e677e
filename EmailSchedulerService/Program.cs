using System;
using System.Xml;
using Microsoft.Win32;
using Microsoft.WindowsMobile.Configuration;

namespace EmailSchedulerService
{
    /// <summary>
    /// Applies the schedule that EmailSchedulerSettings saves: between the day's start time (inclusive)
    /// and end time (exclusive) each included account syncs at its start setting, otherwise at its end
    /// setting, and IMAP IDLE runs only between them.
    /// </summary>
    static class Program
    {
        const string strKey = "Software\\SyteRia\\ES Settings";

        /// <summary>
        /// Checks once a minute and exits once LastChange differs from the value read at start, since a
        /// later Save has started a newer instance.
        /// </summary>
        [MTAThread]
        static void Main()
        {
            // Mono writes registry changes to the files that other programs read up to three seconds
            // later, so the Save that started this program may not be readable yet.
            System.Threading.Thread.Sleep(5000);
            string lastChange = Read("LastChange");
            bool? applied = null;
            while (Read("LastChange") == lastChange)
            {
                bool start = StartApplies(DateTime.Now);
                if (applied != start)
                {
                    Apply(start);
                    applied = start;
                }
                System.Threading.Thread.Sleep(60000);
            }
        }

        /// <summary>
        /// Mono keeps a key's values while a handle to it is open, so each use closes its key and the
        /// next read loads what other programs wrote since.
        /// </summary>
        static string Read(string name)
        {
            using (RegistryKey settings = Registry.CurrentUser.OpenSubKey(strKey))
            {
                return (string)settings.GetValue(name, "");
            }
        }

        /// <summary>
        /// DaysOfWeek holds seven characters from Sunday, '1' for the weekday times; empty means
        /// Monday to Friday.
        /// </summary>
        static bool StartApplies(DateTime now)
        {
            string days = Read("DaysOfWeek");
            if (days == "")
            {
                days = "0111110";
            }
            string suffix = days[(int)now.DayOfWeek] == '1' ? "" : "WE";
            TimeSpan startTime = TimeSpan.Parse(Read("StartTime" + suffix));
            TimeSpan endTime = TimeSpan.Parse(Read("EndTime" + suffix));
            return now.TimeOfDay >= startTime && now.TimeOfDay < endTime;
        }

        static void Apply(bool start)
        {
            using (RegistryKey settings = Registry.CurrentUser.OpenSubKey(strKey))
            {
                foreach (string slot in settings.GetSubKeyNames())
                {
                    using (RegistryKey account = settings.OpenSubKey(slot))
                    {
                        string linger = (string)account.GetValue(start ? "StartLinger" : "EndLinger", "");
                        if ((string)account.GetValue("Include", "") != "True" || linger == "")
                        {
                            continue;
                        }
                        XmlDocument doc = new XmlDocument();
                        XmlElement email = doc.CreateElement("characteristic");
                        email.SetAttribute("type", "EMAIL2");
                        XmlElement guid = doc.CreateElement("characteristic");
                        guid.SetAttribute("type", (string)account.GetValue("GUID"));
                        XmlElement parm = doc.CreateElement("parm");
                        parm.SetAttribute("name", "LINGER");
                        parm.SetAttribute("value", linger);
                        doc.AppendChild(doc.CreateElement("wap-provisioningdoc")).AppendChild(email).AppendChild(guid).AppendChild(parm);
                        ConfigurationManager.ProcessConfiguration(doc, false);
                        Console.WriteLine("LINGER of " + account.GetValue("AccountName") + " set to " + linger);
                    }
                }
            }

            if (Read("IMAPIDLE") == "True")
            {
                string running = Read("IMAPRunning");
                using (RegistryKey settings = Registry.CurrentUser.OpenSubKey(strKey, true))
                {
                    settings.SetValue("IMAPRunning", start.ToString());
                    settings.Flush();
                }
                Console.WriteLine("IMAPRunning set to " + start);
                if (start && running != "True")
                {
                    // ImapIdleService.exe is expected in the same folder as this program.
                    string path = typeof(Program).Assembly.Location;
                    System.Diagnostics.Process.Start(path.Replace("EmailSchedulerService.exe", "ImapIdleService.exe"));
                    Console.WriteLine("ImapIdleService started");
                }
            }
        }
    }
}
