/*
 * Forwards window messages to subscribers: every message raises NewMessage with the boxed message
 * as sender, and ids in a fixed narrow range also raise RedrawToday, before default handling runs.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.WindowsCE.Forms;

namespace ImapIdleService
{
public class MyMessageWindow: MessageWindow 
{
    private EventHandler eh_NewMessage;
    public event EventHandler NewMessage
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        add{this.eh_NewMessage += value;}
        [MethodImpl(MethodImplOptions.Synchronized)]
        remove{ this.eh_NewMessage -= value;}
    }
    private EventHandler eh_redrawToday;
    public event EventHandler RedrawToday
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        add{this.eh_redrawToday += value;}
        [MethodImpl(MethodImplOptions.Synchronized)]
        remove{ this.eh_redrawToday -= value;}
    }
    
	protected override void WndProc(ref Message m) 
	{
		this.eh_NewMessage?.Invoke(m, new EventArgs());
		// Both bounds are exclusive, so only ids 49152 through 49161 pass.
		if (m.Msg > 49151 && m.Msg < 49162)
		{
			this.eh_redrawToday?.Invoke(null, new EventArgs());
		}
		// Runs after the handlers, so default processing still happens.
		base.WndProc(ref m);
	}
}
}
