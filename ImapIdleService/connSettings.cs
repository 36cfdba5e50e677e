/*
 * Loads the IMAP account settings from the current user's registry key into public fields,
 * decrypting the stored user name and password. ServiceForm reads host, port, the credentials, the
 * mailbox name and Debug after each load.
 */
using System;
using System.Text;

using OpenNETCF.Security.Cryptography;


namespace ImapIdleService
{
        public class connSettings
        {
            public string host;
            /// <summary>
            /// Stays at 993 unless IMAPPort holds a number.
            /// </summary>
            public int port = 993;
            public string username;
            public string password;
            public string mailBoxName;
            public bool useSSL;
            public bool useOpenSSL = false;
            public bool Debug = false;
            
           


            /// <summary>
            /// Returns false when IMAPIDLE is not True, when the key is missing, or when any read,
            /// cast, decryption or conversion throws. Fields set before the failure keep their new
            /// values. A missing IMAPIDLE value comes back as "", which Convert.ToBoolean rejects,
            /// so that case also returns false. A missing UserName comes back as a string, so the
            /// byte-array cast throws and the load returns false.
            /// </summary>
            public bool loadsettings()
            {
                //load the registry settings
                string base1 = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                try
                {
                    string s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "IMAPIDLE", "");
                    if (s1 == null || !Convert.ToBoolean(s1))
                    {
                        return false;
                    }
                    mailBoxName = (string)Microsoft.Win32.Registry.GetValue(base1, "IMAPAccountName", "");
                    host = (string)Microsoft.Win32.Registry.GetValue(base1, "ServerAddress", "");
                    // UserName and Password are stored as data-protection blobs for the current
                    // user. Unprotect only works for that user on that device, and the result is
                    // decoded as UTF-8.
                    byte[] s2 = (byte[])Microsoft.Win32.Registry.GetValue(base1, "UserName", "");
                    System.Text.UTF8Encoding encoder = new System.Text.UTF8Encoding();
                    byte[] unprotectedBytes = OpenNETCF.Security.Cryptography.ProtectedData.Unprotect(s2, null, OpenNETCF.Security.Cryptography.DataProtectionScope.CurrentUser);
                    username = encoder.GetString(unprotectedBytes, 0, unprotectedBytes.Length);
                    s2 = (byte[])Microsoft.Win32.Registry.GetValue(base1, "Password", "");
                    
                    byte[] unprotectedBytes2 = OpenNETCF.Security.Cryptography.ProtectedData.Unprotect(s2, null, OpenNETCF.Security.Cryptography.DataProtectionScope.CurrentUser);
                    password = encoder.GetString(unprotectedBytes2, 0, unprotectedBytes2.Length);
                    s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "debug", "");
                    // debug and IMAPPort are optional, and an empty result leaves the default. For
                    // example, IMAPPort "143" sets port to 143, while non-numeric text makes the
                    // whole load return false.
                    if (s1 != null)
                    {
                        if (s1 != "")
                        {
                            Debug = Convert.ToBoolean(s1);
                        }
                    }

                    s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "IMAPPort", "");
                    if (s1 != null)
                    {
                        if (s1 != "")
                        {
                            port = Convert.ToInt32(s1);
                        }
                    }
                }
                catch
                {
                    return false;
                }
                return true;
            }
        }
}
