/*
 * Builds a settings screen for an email scheduler on Windows Mobile and stores what it collects in
 * the registry under the current user's ES Settings key. At startup, LoadSettings queries the
 * device's EMAIL2 configuration for accounts and adds one AccountControl per account to panel1,
 * restoring the linger choices saved for it. It also restores the weekday and weekend start and
 * end times. Save writes the times and every panel control back under numbered subkeys, then
 * starts EmailSchedulerService.exe. Options opens frmSetup and writes its values, encrypting the
 * IMAP user name and password.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Data;
using System.Xml;
using System.Text;
using Microsoft.WindowsMobile.Configuration;
using Microsoft.Win32;
using OpenNETCF.Security.Cryptography;
using System.Collections.Generic;

namespace EmailSchedulerSettings {
    public partial class Form1 : System.Windows.Forms.Form {

        public Form1() {
            InitializeComponent();
            // If loading fails, the user has already seen the error message, and the form closes.
            bool result = LoadSettings();
            if (!result) {
                this.Close();
            }
        }

        /// <summary>
        /// Returns false if any exception occurs while reading the accounts or the registry, after
        /// showing its message; returns true otherwise, including when no accounts are found.
        /// </summary>
        private bool LoadSettings()
        {
            XmlDocument emailSettings = new XmlDocument();
            emailSettings.LoadXml("<wap-provisioningdoc>" +
                                  "<characteristic-query type='EMAIL2' />" +
                                  "</wap-provisioningdoc>");

            // The second argument asks for the result document, which holds one characteristic
            // node per configured email account.
            XmlDocument emailResult = Microsoft.WindowsMobile.Configuration.ConfigurationManager.ProcessConfiguration(emailSettings, true);
            try
            {
                // The account nodes sit two levels below the root of the result document, so a
                // result without that shape throws and is reported by the catch block.
                XmlNodeList accounts = emailResult.ChildNodes[0].ChildNodes[0].ChildNodes;
                for (int i = 0; i < accounts.Count; i++)
                {
                    // The account's type attribute is its identifier; it is matched against the
                    // saved GUID below and stored on the control so Save can write it out.
                    string strAccountGUID = accounts[i].Attributes["type"].Value;

                    string strName = "NO ACCOUNTS FOUND";
                    string strLinger;

                    string strInServer = "NA";
                    string strUser = "";

                    bool bIMAPCap = false;
                    // Each child is a parameter node, and its name attribute selects which local
                    // value it fills; names not listed here are ignored.
                    for (int j = 0; j < accounts[i].ChildNodes.Count; j++)
                    {
                        if (accounts[i].ChildNodes[j].Attributes["name"].Value == "SERVICENAME")
                        {
                            strName = accounts[i].ChildNodes[j].Attributes["value"].Value;
                        }
                        else if (accounts[i].ChildNodes[j].Attributes["name"].Value == "LINGER")
                        {
                            strLinger = accounts[i].ChildNodes[j].Attributes["value"].Value;
                        }
                        else if (accounts[i].ChildNodes[j].Attributes["name"].Value == "SERVICETYPE")
                        {
                            // A service type containing IMAP anywhere in its text marks the
                            // account as IMAP-capable.
                            if (accounts[i].ChildNodes[j].Attributes["value"].Value.IndexOf("IMAP") > -1)
                            {
                                bIMAPCap = true;
                            }
                        }
                        else if (accounts[i].ChildNodes[j].Attributes["name"].Value == "INSERVER")
                        {
                            strInServer = accounts[i].ChildNodes[j].Attributes["value"].Value;
                        }
                        else if (accounts[i].ChildNodes[j].Attributes["name"].Value == "AUTHNAME")
                        {
                            strUser = accounts[i].ChildNodes[j].Attributes["value"].Value;
                        }
                    }

                    string strKey = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                    AccountControl account = new AccountControl(strName);

                    // Saved accounts are stored by position, so subkey i is only applied when the
                    // GUID saved there matches this account. GetValue yields null when the subkey
                    // is missing and "-1" when the value is missing; neither matches a real GUID.
                    string guid = (string)Registry.GetValue(strKey + "\\" + i.ToString(), "GUID", "-1");
                    if (guid != null)
                    {
                        if (guid == strAccountGUID)
                        {
                            string strEL = (string)Registry.GetValue(strKey + "\\" + i.ToString(), "EndLinger", "-1");
                            string strSL = (string)Registry.GetValue(strKey + "\\" + i.ToString(), "StartLinger", "-1");
                            string strInclude = (string)Registry.GetValue(strKey + "\\" + i.ToString(), "Include", "-1");
                            if (strEL != null && strSL != null && strInclude != null)
                            {
                                account.StartLinger = strSL;
                                account.EndLinger = strEL;
                                // Saved linger values are minute counts that getIndex turns into
                                // list positions; for example, "30" selects position 4.
                                account.comEndLinger.SelectedIndex = getIndex(strEL);
                                account.comStart.SelectedIndex = getIndex(strSL);

                                account.cbAccountName.Checked = System.Convert.ToBoolean(strInclude);
                            }
                        }
                    }
                    account.GUID = strAccountGUID;
                    account.IMAPCap = bIMAPCap;
                    account.inServer = strInServer;
                    account.UserName = strUser;
                    int height = account.Height+1;
                    // Controls stack top to bottom with a one-pixel gap; for example, with a
                    // height of 40 the third account (i = 2) sits at y = 82.
                    System.Drawing.Point p = new System.Drawing.Point(0, (i * height));
                    account.Location = p;
                    panel1.Controls.Add(account);

                     // These times are read again on every pass of the account loop, so with no
                     // accounts the pickers keep their designer defaults.
                     string strStart = (string)Registry.GetValue(strKey, "StartTime", "-1");
                     string strEnd = (string)Registry.GetValue(strKey, "EndTime", "-1");
                     if (strStart != "-1" && strStart != null)
                     {
                       // Save stores only the time of day, such as "08:30:00", so parsing gives
                       // today's date at that time.
                       dtpStart.Value = System.DateTime.Parse(strStart);
                       dtpEndTime.Value = System.DateTime.Parse(strEnd);
                     }
                     string strStartWE = (string)Registry.GetValue(strKey, "StartTimeWE", "-1");
                     string strEndWE = (string)Registry.GetValue(strKey, "EndTimeWE", "-1");
                     if (strStartWE != "-1" && strStartWE != null)
                     {
                         dtpStartWE.Value = System.DateTime.Parse(strStartWE);
                         dtpEndWE.Value = System.DateTime.Parse(strEndWE);
                     }
                }
            }
            catch (Exception e)
            {
                MessageBox.Show("error: " + e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Maps a minute count to its list position, from "0" to 0 up to "1440" to 8, in the order
        /// 0, 5, 10, 15, 30, 60, 120, 240, 1440. Any other text, including "-1", gives -1, which
        /// clears the selection.
        /// </summary>
        private int getIndex(string input)
        {
            switch (input)
            {
                case "0":
                    return 0;
                case "5":
                    return 1;
                case "10":
                    return 2;
                case "15":
                    return 3;
                case "30":
                    return 4;
                case "60":
                    return 5;
                case "120":
                    return 6;
                case "240":
                    return 7;
                case "1440":
                    return 8;
                default:
                    return -1;
            }
        }
        private void menuItem1_Click(object sender, System.EventArgs e) {
            string regKey = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
            // Records when the settings were last saved, in the device's default date-time format.
            string strValue = System.DateTime.Now.ToString();

            Registry.SetValue(regKey, "LastChange", strValue, Microsoft.Win32.RegistryValueKind.String);
            // TimeOfDay drops the picker's date part, so only the hour, minute and second are
            // stored, in the form LoadSettings parses.
            Registry.SetValue(regKey, "StartTime", dtpStart.Value.TimeOfDay.ToString(), Microsoft.Win32.RegistryValueKind.String);
            Registry.SetValue(regKey, "EndTime", dtpEndTime.Value.TimeOfDay.ToString(), Microsoft.Win32.RegistryValueKind.String);
            Registry.SetValue(regKey, "StartTimeWE", dtpStartWE.Value.TimeOfDay.ToString(), Microsoft.Win32.RegistryValueKind.String);
            Registry.SetValue(regKey, "EndTimeWE", dtpEndWE.Value.TimeOfDay.ToString(), Microsoft.Win32.RegistryValueKind.String);

            try
            {
                // Removes subkeys named "0" up to one less than the current subkey count, so the
                // per-account entries can be rewritten from scratch. If a delete throws, the catch
                // only logs it and no further subkeys are deleted.
                using (RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\SyteRia\\ES Settings"))
                {
                    string[] rkSKN = rk.GetSubKeyNames();
                    for (int i = 0; i < rkSKN.Length; i++)
                    {
                        rk.DeleteSubKey(i.ToString(), true);
                    }
                }
        }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message);
            }
            // Each control is written under its panel index, the same index LoadSettings uses when
            // it matches GUIDs, and every panel control is cast to AccountControl.
            for (int i = 0; i < (panel1.Controls.Count); i++)
            {
                AccountControl account = (AccountControl)panel1.Controls[i];
                string key = regKey + "\\" + i.ToString();

                Registry.SetValue(key, "AccountName", account.AccountName, Microsoft.Win32.RegistryValueKind.String);
                Registry.SetValue(key, "GUID", account.GUID, Microsoft.Win32.RegistryValueKind.String);
                Registry.SetValue(key, "StartLinger", account.StartLinger, Microsoft.Win32.RegistryValueKind.String);
                Registry.SetValue(key, "EndLinger", account.EndLinger, Microsoft.Win32.RegistryValueKind.String);
                Registry.SetValue(key, "Include", account.cbAccountName.Checked.ToString(), Microsoft.Win32.RegistryValueKind.String);
            }
            // launch Scheduler
            System.Reflection.Module[] m = this.GetType().Assembly.GetModules();
            string fullName = m[0].FullyQualifiedName;
            string name = m[0].Name;
            // Swaps the module's file name for the service's, so the service is looked for in the
            // same folder; for example, \App\Settings.exe becomes \App\EmailSchedulerService.exe.
            string emailSchedulerPath = fullName.Replace(name, "EmailSchedulerService.exe");
            System.Diagnostics.Process p = new System.Diagnostics.Process();
            p.StartInfo.FileName = emailSchedulerPath;
            p.Start();
            // Close releases this Process object's resources; the started program keeps running.
            p.Close();

            this.Close();

        }

        /// <summary>
        /// Registry values are only written by Save and by Options, so closing here keeps what was
        /// stored before.
        /// </summary>
        private void menuItem2_Click(object sender, System.EventArgs e) {
            //discard changes and quit
            this.Close();
        }

        /// <summary>
        /// The text is a fixed message built in code and shown in a dialog with an OK button.
        /// </summary>
        private void button1_Click(object sender, System.EventArgs e) {
            string strHelp = "Email Settings\n\r";
            strHelp += "Set the times you would like your email settings to change for both weekdays and weekends (you can set the days under options).  Then, for each email account you want included, check the box next to the name of the account, then select the settings you would like set at the start and end times.  Click save when done. ";

            MessageBox.Show(strHelp, "Help", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        }

        /// <summary>
        /// Options reads the saved days, lets frmSetup edit them along with the IMAP settings, and
        /// writes them back only if the dialog returns OK.
        /// </summary>
        private void btnSetup_Click(object sender, EventArgs e) {
            string strRegKey = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";

            string strDaysOfWeek = (string)Registry.GetValue(strRegKey, "DaysOfWeek", "");
            // GetValue returns null when the key does not exist yet, so an empty string is passed
            // to frmSetup instead.
            if (strDaysOfWeek == null) {
                strDaysOfWeek = "";
            }
            List<AccountControl> accountList = new List<AccountControl>();
            // frmSetup gets the same AccountControl objects shown in the panel.
            foreach (Control c in panel1.Controls) {
                accountList.Add((AccountControl)c);
            }

            frmSetup frmsetup = new frmSetup(strDaysOfWeek, accountList);

            if (frmsetup.ShowDialog() == DialogResult.OK) {

                // The account name, server, port, debug, hide-form and credential values are
                // written only when IMAP is enabled; otherwise the values from a previous save
                // stay in place.
                if (frmsetup.checkBoxEnableIMAP.Checked) {
                    Registry.SetValue(strRegKey, "DaysOfWeek", frmsetup.strDaysOfWeek);

                    Registry.SetValue(strRegKey, "IMAPIDLE", frmsetup.checkBoxEnableIMAP.Checked.ToString());
                    // The selected item is an AccountControl, and only its AccountName is stored.
                    Registry.SetValue(strRegKey, "IMAPAccountName", ((AccountControl)frmsetup.comboBoxAccounts.SelectedItem).AccountName);
                    Registry.SetValue(strRegKey, "ServerAddress", frmsetup.textBoxServerAddress.Text);
                    Registry.SetValue(strRegKey, "debug", frmsetup.checkBoxDebug.Checked.ToString());
                    Registry.SetValue(strRegKey, "IMAPPort", frmsetup.textBoxPortNumber.Text);
                    Registry.SetValue(strRegKey, "HideForm", frmsetup.checkBoxHideForm.Checked.ToString());

                    UTF8Encoding ByteConverter = new UTF8Encoding();
                    //ProtectedData encryption

                    byte[] dataToEncryptPW = ByteConverter.GetBytes(frmsetup.textBoxPassword.Text);
                    // CurrentUser scope ties the blob to this user, so another user's context
                    // cannot unprotect it. Text is UTF-8-encoded first, and the reader must decode
                    // with the same encoding.
                    byte[] encryptedDataPW = ProtectedData.Protect(dataToEncryptPW, null, DataProtectionScope.CurrentUser);

                    // The user name is encrypted the same way as the password and stored as a
                    // binary value.
                    byte[] dataToEncryptUser = ByteConverter.GetBytes(frmsetup.textBoxUserName.Text);
                    byte[] encryptedDataUser = ProtectedData.Protect(dataToEncryptUser, null, DataProtectionScope.CurrentUser);
                    Registry.SetValue(strRegKey, "UserName", encryptedDataUser, RegistryValueKind.Binary);
                    Registry.SetValue(strRegKey, "Password", encryptedDataPW, RegistryValueKind.Binary);
    }
                else {
                    // With IMAP turned off, IMAPIDLE is stored as "False" alongside the chosen
                    // days.
                    Registry.SetValue(strRegKey, "DaysOfWeek", frmsetup.strDaysOfWeek);
                    Registry.SetValue(strRegKey, "IMAPIDLE", frmsetup.checkBoxEnableIMAP.Checked.ToString());
                }
            }
        }
    }
}
