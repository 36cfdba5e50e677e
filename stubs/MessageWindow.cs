// Stand-in for the handheld's Microsoft.WindowsCE.Forms message window: no native window exists here,
// so messages reach WndProc only when something calls it.
using System;

namespace Microsoft.WindowsCE.Forms
{
    public struct Message
    {
        public int Msg;
    }

    public class MessageWindow : IDisposable
    {
        protected virtual void WndProc(ref Message m)
        {
        }

        public void Dispose()
        {
        }
    }
}
