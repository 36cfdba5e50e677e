// Stand-in for the parts of the OpenNETCF Smart Device Framework that the programs call; each hands
// on to the desktop framework's own class.
using System.Drawing;
using System.Windows.Forms;

namespace OpenNETCF.Security.Cryptography
{
    public enum DataProtectionScope
    {
        CurrentUser
    }

    public static class ProtectedData
    {
        public static byte[] Protect(byte[] userData, byte[] optionalEntropy, DataProtectionScope scope)
        {
            return System.Security.Cryptography.ProtectedData.Protect(userData, optionalEntropy, (System.Security.Cryptography.DataProtectionScope)scope);
        }

        public static byte[] Unprotect(byte[] encryptedData, byte[] optionalEntropy, DataProtectionScope scope)
        {
            return System.Security.Cryptography.ProtectedData.Unprotect(encryptedData, optionalEntropy, (System.Security.Cryptography.DataProtectionScope)scope);
        }
    }
}

namespace OpenNETCF.Windows.Forms
{
    public class NotifyIcon
    {
        private readonly System.Windows.Forms.NotifyIcon icon = new System.Windows.Forms.NotifyIcon();

        public event MouseEventHandler MouseDown
        {
            add { icon.MouseDown += value; }
            remove { icon.MouseDown -= value; }
        }

        public Icon Icon
        {
            get { return icon.Icon; }
            set { icon.Icon = value; }
        }

        public bool Visible
        {
            get { return icon.Visible; }
            set { icon.Visible = value; }
        }

        public void Dispose()
        {
            icon.Dispose();
        }
    }
}

namespace OpenNETCF.Diagnostics
{
    /// <summary>
    /// Flushes each line, so the file is complete while the program still runs.
    /// </summary>
    public class TextWriterTraceListener : System.Diagnostics.TextWriterTraceListener
    {
        public TextWriterTraceListener(string path) : base(path)
        {
        }

        public override void WriteLine(string message)
        {
            base.WriteLine(message);
            Flush();
        }
    }
}
