/*
 * Keeps an IMAP IDLE session running in the background and shows its state in a log box, a status
 * label and a tray icon. OnLoad builds the tray icon and message window, then StartNewSession
 * tests the network, reads the registry settings, builds a fresh ImapClient and starts ImapLoop on
 * a background thread. When that loop ends with an error it adjusts the stored timeout and raises
 * ConnectionLost, which starts another session under an attempt limit. A second background thread
 * checks the registry and the socket once a minute and closes the form when told to. _imapClient,
 * _clientThread and _ConnectionStatus are shared by these threads, and UI changes are marshalled
 * to the form's thread with Invoke.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Net;
using System.Text;
using System.Windows.Forms;
using OpenNETCF.Diagnostics;
using ImapHelper;
using System.Threading;
using System.IO;
using OpenNETCF.Security.Cryptography;

namespace ImapIdleService
{
    public partial class ServiceForm : Form
    {
        /// <summary>
        /// Native power-management call. OnLoad passes (3, 1) and OnClosing passes (3, 0), so the
        /// requirement set at load is withdrawn again on close.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("CoreDll.dll")]
        private static extern bool PowerPolicyNotify(int dwMessage, int onOrOff);  
        [System.Runtime.InteropServices.DllImport("CoreDll.dll")]
        private static extern int ShowWindow(
                                IntPtr hWnd, // window handle
                                int nCmdShow // how to show window
                                );
        /// <summary>
        /// Show command handed to ShowWindow when the form is to be minimized rather than hidden,
        /// that is when _HideForm is false.
        /// </summary>
        private const int SW_MINIMIZED = 6;

        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItemExit;
        private System.Windows.Forms.MenuItem menuItemConfirm;
        private System.Windows.Forms.MenuItem menuItemReconnect;
        private System.Windows.Forms.MenuItem menuItemHide;
        private Label label1;
        public Label labelCurrentStatus;
        private TextBox textBoxMessages;
        private TextBox textBoxSendMessage;
        private Button buttonSend;
        private CheckBox checkBoxSendMessages;
        /// <summary>
        /// Current client. StartNewSession replaces it only after the network test and the settings
        /// load succeed. The UI handlers, the watcher thread and ImapLoop all use whichever
        /// instance is stored at the time.
        /// </summary>
        private ImapClient _imapClient;
        /// <summary>
        /// Thread running ImapLoop for the current session. Force Reconnect and closing abort it.
        /// </summary>
        private Thread _clientThread;
        /// <summary>
        /// Background thread running SystemWatcher. It is started once, in OnLoad.
        /// </summary>
        private Thread _SystemCheckThread;
        private connSettings _connectionSettings;
        /// <summary>
        /// Written by UpdateConnectionStatus from whichever thread calls it. The watcher stops
        /// checking once it reads Disconnected.
        /// </summary>
        private ConnectionStatus _ConnectionStatus;
        /// <summary>
        /// Raised by ImapLoop on the client thread with a null sender, so the handler, and the new
        /// session it starts, run on that thread and not on the UI thread.
        /// </summary>
        public event EventHandler ConnectionLost;
        public OpenNETCF.Windows.Forms.NotifyIcon _notifyIcon;
        private MyMessageWindow _messageWindow;
        /// <summary>
        /// Cleared on the first switch to Connected, so the form is hidden or minimized only that
        /// first time and is left visible on later Connected updates.
        /// </summary>
        private bool _HideAtStart = true;
        /// <summary>
        /// Set once a debug.txt listener has been added, so later sessions don't add a second
        /// listener for the same file.
        /// </summary>
        private bool _Debuggerloaded = false;
        /// <summary>
        /// True hides the form and false minimizes it with ShowWindow. It is read from the registry
        /// only in debug mode, in LoadSettings.
        /// </summary>
        private bool _HideForm = true;
        /// <summary>
        /// Number of reconnects started in the current burst. ServiceForm_ConnectionLost resets it
        /// after 15 quiet seconds or when it gives up.
        /// </summary>
        private int _ConnectionAttempts = 0;
        /// <summary>
        /// Time of the last ConnectionLost. It starts at DateTime.MinValue, so the first loss is
        /// always treated as the start of a new burst.
        /// </summary>
        private DateTime _LastReconnect;
        private System.Windows.Forms.Timer ReconnectTimer;


       
        /// <summary>
        /// Native mail-sync call. _imapClient_NotifyMail uses it to sync the configured account
        /// after the client reports new mail.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("cemapi.dll")]
        public static extern int MailSyncMessages(string AccountName,uint Flags);

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItemExit = new System.Windows.Forms.MenuItem();
            this.menuItemConfirm = new System.Windows.Forms.MenuItem();
            this.menuItemReconnect = new System.Windows.Forms.MenuItem();
            this.menuItemHide = new System.Windows.Forms.MenuItem();
            this.label1 = new System.Windows.Forms.Label();
            this.labelCurrentStatus = new System.Windows.Forms.Label();
            this.textBoxMessages = new System.Windows.Forms.TextBox();
            this.textBoxSendMessage = new System.Windows.Forms.TextBox();
            this.buttonSend = new System.Windows.Forms.Button();
            this.checkBoxSendMessages = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItem1);
            this.mainMenu1.MenuItems.Add(this.menuItemHide);
            // 
            // menuItem1
            // 
            this.menuItem1.MenuItems.Add(this.menuItemExit);
            this.menuItem1.MenuItems.Add(this.menuItemConfirm);
            this.menuItem1.MenuItems.Add(this.menuItemReconnect);
            this.menuItem1.Text = "Options";
            // 
            // menuItemExit
            // 
            this.menuItemExit.Text = "Exit Service (will stop IDLE)";
            this.menuItemExit.Click += new System.EventHandler(this.menuItemExit_Click);
            // 
            // menuItemConfirm
            // 
            this.menuItemConfirm.Text = "Confirm Connection";
            this.menuItemConfirm.Click += new System.EventHandler(this.menuItemConfirm_Click);
            // 
            // menuItemReconnect
            // 
            this.menuItemReconnect.Text = "Force Reconnect";
            this.menuItemReconnect.Click += new System.EventHandler(this.menuItemReconnect_Click);
            // 
            // menuItemHide
            // 
            this.menuItemHide.Text = "Hide";
            this.menuItemHide.Click += new System.EventHandler(this.menuItemHide_Click);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(4, 4);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(100, 20);
            this.label1.Text = "Current Status";
            // 
            // labelCurrentStatus
            // 
            this.labelCurrentStatus.Location = new System.Drawing.Point(93, 4);
            this.labelCurrentStatus.Name = "labelCurrentStatus";
            this.labelCurrentStatus.Size = new System.Drawing.Size(144, 20);
            // 
            // textBoxMessages
            // 
            this.textBoxMessages.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Regular);
            this.textBoxMessages.Location = new System.Drawing.Point(0, 26);
            this.textBoxMessages.Multiline = true;
            this.textBoxMessages.Name = "textBoxMessages";
            this.textBoxMessages.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxMessages.Size = new System.Drawing.Size(240, 241);
            this.textBoxMessages.TabIndex = 2;
            // 
            // textBoxSendMessage
            // 
            this.textBoxSendMessage.Location = new System.Drawing.Point(2, 244);
            this.textBoxSendMessage.Name = "textBoxSendMessage";
            this.textBoxSendMessage.Size = new System.Drawing.Size(170, 21);
            this.textBoxSendMessage.TabIndex = 3;
            this.textBoxSendMessage.Text = "NOOP";
            this.textBoxSendMessage.Visible = false;
            // 
            // buttonSend
            // 
            this.buttonSend.Location = new System.Drawing.Point(179, 244);
            this.buttonSend.Name = "buttonSend";
            this.buttonSend.Size = new System.Drawing.Size(56, 20);
            this.buttonSend.TabIndex = 4;
            this.buttonSend.Text = "Send";
            this.buttonSend.Visible = false;
            this.buttonSend.Click += new System.EventHandler(this.buttonSend_Click);
            // 
            // checkBoxSendMessages
            // 
            this.checkBoxSendMessages.Checked = true;
            this.checkBoxSendMessages.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxSendMessages.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Regular);
            this.checkBoxSendMessages.Location = new System.Drawing.Point(1, 222);
            this.checkBoxSendMessages.Name = "checkBoxSendMessages";
            this.checkBoxSendMessages.Size = new System.Drawing.Size(233, 20);
            this.checkBoxSendMessages.TabIndex = 7;
            this.checkBoxSendMessages.Text = "Send Messages (Advanced Users Only!)";
            this.checkBoxSendMessages.Visible = false;
            this.checkBoxSendMessages.CheckStateChanged += new System.EventHandler(this.checkBoxSendMessages_CheckStateChanged);
            // 
            // ServiceForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.Controls.Add(this.textBoxMessages);
            this.Controls.Add(this.checkBoxSendMessages);
            this.Controls.Add(this.buttonSend);
            this.Controls.Add(this.textBoxSendMessage);
            this.Controls.Add(this.labelCurrentStatus);
            this.Controls.Add(this.label1);
            this.Menu = this.mainMenu1;
            this.Name = "ServiceForm";
            this.Text = "Idle Service";
            this.Load += new System.EventHandler(this.ServiceForm_Load);
            this.ResumeLayout(false);
            
        }

        #endregion

        /// <summary>
        /// InitializeComponent must run first because PrintMessage writes into textBoxMessages.
        /// Name is the form's designer name and is used as the log source.
        /// </summary>
        public ServiceForm()
        {
            InitializeComponent();
            PrintMessage("Idle Service Started, Version: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version, Name);
            PrintMessage("Initializing Complete", Name);            
        }

        
        /// <summary>
        /// Order matters here. The tray icon exists before UpdateConnectionStatus sets its icon,
        /// and ConnectionLost is subscribed before StartNewSession starts a client thread that may
        /// raise it.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            

            _notifyIcon = new OpenNETCF.Windows.Forms.NotifyIcon();
            _notifyIcon.MouseDown += new MouseEventHandler(_notifyIcon_MouseDown);
            ConnectionLost += new EventHandler(ServiceForm_ConnectionLost);

            PrintMessage("Setting Min Power Req.", Name);
            PowerPolicyNotify(3,1);
            
            _ConnectionStatus = ConnectionStatus.Connected;
            // Starts in Disconnected, so the red icon shows and the form stays visible until the
            // first switch to Connected.
            UpdateConnectionStatus(ConnectionStatus.Disconnected);

            PrintMessage("Starting Session", Name);
            // The message window's events only log incoming messages and refresh the label and
            // icon when the Today screen is redrawn.
            _messageWindow = new MyMessageWindow();
            _messageWindow.NewMessage += new EventHandler(_messageWindow_NewMessage);
            _messageWindow.RedrawToday += new EventHandler(_messageWindow_RedrawToday);

           
            StartNewSession();
            // The watcher starts after the first session is set up, and its first check waits a
            // full minute.
            _SystemCheckThread = new Thread(this.SystemWatcher);
            _SystemCheckThread.IsBackground = true;
            _SystemCheckThread.Start();
            
        }

        
        ~ServiceForm()
        {
            
        }

        /// <summary>
        /// Tear-down order: the power requirement and the tray icon go first. The client thread is
        /// then aborted before Disconnect, so ImapLoop's abort filter absorbs the error and no
        /// ConnectionLost reconnect starts while closing. A failure inside the try is only logged,
        /// and base.OnClosing still runs.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            PrintMessage("Removing Power Req.", Name);
            PowerPolicyNotify(3, 0);
            
            PrintMessage("Removing Icon", Name);
            _notifyIcon.Dispose();
            

            PrintMessage("Closing Connection", Name);
            // shutdown thread, and disconnect imap
            try
            {
                _messageWindow.Dispose();
                _clientThread.Abort();
                _imapClient.Disconnect();
                _SystemCheckThread.Abort();
            }
            catch (Exception ex)
            {

                PrintMessage("Error Closing thread: " + ex.Message, Name);
            }

            PrintMessage("Program is now exiting", Name);
            base.OnClosing(e);
        }

        /// <summary>
        /// Body of the client thread. It prepares the network route, then runs the session through
        /// _imapClient.Connect, and the way that call ends decides what follows. A timeout raises
        /// the stored timeout by one, any other error lowers it by one, and both raise
        /// ConnectionLost. An abort does neither.
        /// </summary>
        private void ImapLoop()
        {
            
            try
            {
              
                StringBuilder error = new StringBuilder();
                string hostname;
                hostname = _connectionSettings.host;
                if(!hostname.Contains("http://"))
                {
                    hostname = "http://" + hostname;
                }
                // A result of -1 is only logged; Connect is tried either way.
                if (ImapHelper.NativeFuncs.ensureconnected(error, hostname, false, 0) == -1)
                    PrintMessage("can't hold network connection", "ConnectionManager");
                else
                    PrintMessage("Connection should hold", "ConnectionManager");
                _imapClient.Connect(_connectionSettings.username, _connectionSettings.password);
            }
            catch (Exception) when ((Thread.CurrentThread.ThreadState & ThreadState.AbortRequested) != 0)
            {
                // Force Reconnect and closing abort this thread, and the session goes with it (Mono
                // ends a blocked read with an IOException first).
            }
            catch (TimeoutException)
            {
                //read timeout after ~ 10 min of inactivity
                //so increment the timeout value in registry
                int Timeout = getTimeoutValue() + 1;
                // setTimeoutValue clamps the new value to the range 2 to 30, so a stored 30 stays
                // 30.
                setTimeoutValue(Timeout);
                PrintMessage("Rec. timeout, setting timeoutValue to: " + getTimeoutValue().ToString(), Name);
                // The event is raised synchronously, so the next session is started from this
                // thread before the lines after the catch blocks run.
                ConnectionLost(null, new EventArgs());
            }
            catch (Exception ex)
            {
                //Socket closed unexpectedly, power off or something
                //Decrement the value in the registry, because we were losing connection
                //before the 10 min time out.
                int Timeout = getTimeoutValue() - 1;
                // Example: a stored 8 becomes 7. A stored 2 would go to 1 and be clamped back to
                // 2.
                setTimeoutValue(Timeout);
                PrintMessage("Connection was lost: " + ex.Message + " ::Setting timoutValue to:" + getTimeoutValue().ToString(), Name);
                ConnectionLost(null, new EventArgs());

            }
            // Runs after any ConnectionLost raised above has returned, which includes the start of
            // the next session.
            UpdateConnectionStatus(ConnectionStatus.Disconnected);
            PrintMessage("This thread is closing", Name);
            
        }

      
        /// <summary>
        /// Each step depends on the one before it. A failed network test stops everything else, the
        /// settings must be loaded before the client takes host and port, and the client must exist
        /// before the thread running ImapLoop uses it. A failure at any step is only logged, and
        /// fields for the steps not yet reached keep their previous values.
        /// </summary>
        private void StartNewSession()
        {
            try
            {
                TestConnection();
                LoadSettings();
                SetupImapClient();
                SetupClientThread();
                PrintMessage("New Session Started", Name);
            }
            catch (Exception ex)
            {
                PrintMessage("Error starting new session: " + ex.Message, Name);
            }
        }

        /// <summary>
        /// Throws if the probe page can't be fetched. A non-OK status also throws, after the
        /// response is closed. HttpWebRequest itself throws a WebException for error statuses, and
        /// StartNewSession logs that the same way.
        /// </summary>
        private void TestConnection()
        {
            string test = "http://www.google.com/";
            PrintMessage("Testing Network...", Name);
            HttpWebRequest webReq = (HttpWebRequest)WebRequest.Create(test);

            HttpWebResponse webResponse = (HttpWebResponse)webReq.GetResponse();
            if (webResponse.StatusCode == HttpStatusCode.OK)
            {
                webResponse.Close();
                PrintMessage("Network OK", Name);
            }
            else
            {
                webResponse.Close();
                throw new Exception("Network not responding");
            }
                             
        }
     
        private void SetupClientThread()
        {
            ThreadStart imapLoopThreadStart = new ThreadStart(this.ImapLoop);
            _clientThread = new Thread(imapLoopThreadStart);
            // Marked as a background thread, so a running session doesn't keep the process alive
            // after the form closes.
            _clientThread.IsBackground = true;
            _clientThread.Name = "ImapClientThread";
            _clientThread.Start();
        }

       
        /// <summary>
        /// Called for every new session, so changes made to the registry take effect on reconnect.
        /// The false result of loadsettings is not checked, and the fields keep whatever it
        /// assigned before it stopped.
        /// </summary>
        private void LoadSettings()
        {
            PrintMessage("Loading Registry Settings", Name);
            try
            {
                _connectionSettings = new connSettings();
                _connectionSettings.loadsettings();
                // The debug listener is added only once per process, guarded by _Debuggerloaded.
                if (_connectionSettings.Debug && !_Debuggerloaded)
                {
                    try
                    {
                        System.Reflection.Module[] modules = this.GetType().Assembly.GetModules();
                        string root = modules[0].FullyQualifiedName;
                        string fileName = modules[0].Name;
                        // The log file sits beside the executable. The module's file name is
                        // replaced within its full path, so \Program Files\Idle\Service.exe gives
                        // \Program Files\Idle\debug.txt.
                        string f2 = root.Replace(fileName, "debug.txt");

                        System.Diagnostics.Debug.Listeners.Add(new OpenNETCF.Diagnostics.TextWriterTraceListener(f2));
                        _Debuggerloaded = true;
                        
                    }
                    catch
                    {
                        PrintMessage("couldn't load debug.txt", Name);
                    }
                    
                    #region setUp HideForm

                    //once we get to this stage we know we're debugging, so just set the hideform value
                    //ServiceForm doesn't have to keep checking, because we're not live.
                    try
                    {
                        string base1 = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                        // A missing value returns the default "", which Convert.ToBoolean rejects,
                        // so the catch keeps the default of true. A missing key returns null and
                        // is skipped.
                        string s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "HideForm", "");
                        if (s1 != null)
                        {
                            _HideForm = Convert.ToBoolean(s1);
                        }
                       
                    }
                    catch 
                    {
                        PrintMessage("unable to set HideForm, default will be used", Name);
                    }

                    #endregion  

                }
            }
            catch (Exception ex)
            {
                PrintMessage("Error loading settings: " + ex.Message, Name);
            }
        }
     
        /// <summary>
        /// Builds a fresh client from the current settings and the timeout stored in the registry,
        /// then hooks up its log and new-mail events.
        /// </summary>
        private void SetupImapClient()
        {
            PrintMessage("Setting up the client", Name); 
            int timeOut = getTimeoutValue();
            _imapClient = new ImapClient(_connectionSettings.host, _connectionSettings.port, timeOut);
            _imapClient.GotMessage += new ImapClient.GotMessageEventHandler(_imapClient_GotMessage);
            _imapClient.NotifyMail += new ImapHelper.ImapClient.NotifyMailEventHandler(_imapClient_NotifyMail);
        }

        private void _notifyIcon_MouseDown(object sender, MouseEventArgs e)
        {
            this.Show();
        }

        /// <summary>
        /// Limits quick reconnects: a loss more than 15 seconds after the previous one starts a new
        /// count. Example: three losses a few seconds apart start sessions at counts 0, 1 and 2.
        /// The fourth sees 3, logs the restart message, resets the count and throws. The catch only
        /// logs that, so this burst starts no further session.
        /// </summary>
        private void ServiceForm_ConnectionLost(object sender, EventArgs e)
        {
            if (DateTime.Now - _LastReconnect > new TimeSpan(0,0,15) )
            {
                _ConnectionAttempts = 0;
            }

            _LastReconnect = DateTime.Now;
            try
            {
                if (_ConnectionAttempts > 2)
                {
                    PrintMessage("Error Connecting, You will need to restart it.  You might check your login/connection settings.", Name);
                    _ConnectionAttempts = 0;
                    throw new Exception("Bad Login");
                }
                StartNewSession();
                // Counted only after StartNewSession returns, because that method logs its own
                // failures instead of throwing.
                _ConnectionAttempts++;

            }
            catch (Exception ex)
            {
                PrintMessage("Error resetting the connection: " + ex.Message, Name);
            }
        }

        /// <summary>
        /// Refreshes the label and tray icon from the stored status. Icon files are loaded from
        /// beside the executable: red for Disconnected, green for Connected, yellow for GotNewMail.
        /// </summary>
        private void _messageWindow_RedrawToday(object sender, EventArgs e)
        {
            PrintMessage("Today Screen Redraw", "MessageHandler");

            labelCurrentStatus.Text = _ConnectionStatus.ToString();

            System.Reflection.Module[] modules = this.GetType().Assembly.GetModules();
            string root = modules[0].FullyQualifiedName;
            string fileName = modules[0].Name;
            switch (_ConnectionStatus)
            {
                case ConnectionStatus.Disconnected:
                    {
                        string s2 = root.Replace(fileName, "notifyred.ico");
                        _notifyIcon.Icon = new Icon(s2);
                        break;
                    }
                case ConnectionStatus.Connected:
                    {
                        string s2 = root.Replace(fileName, "notifygreen.ico");
                        _notifyIcon.Icon = new Icon(s2);
                        break;
                    }
                case ConnectionStatus.GotNewMail:
                    {
                        string s2 = root.Replace(fileName, "notifyyellow.ico");
                        _notifyIcon.Icon = new Icon(s2);
                        break;
                    }
            }
            _notifyIcon.Visible = true;


        }

        private void _messageWindow_NewMessage(object sender, EventArgs e)
        {
            // The sender is cast to a Message, so the message window has to raise this event with
            // the message as its sender, or the cast throws.
            PrintMessage("Message: " + ((Microsoft.WindowsCE.Forms.Message)sender).Msg.ToString(), "MessageHandler");
        }

        /// <summary>
        /// Shows the yellow icon while the platform mail sync runs for the configured account. It
        /// then keeps that icon for two seconds on the calling thread before switching to
        /// Connected.
        /// </summary>
        private void _imapClient_NotifyMail()
        {
            PrintMessage("Starting send/receive", Name);
            UpdateConnectionStatus(ConnectionStatus.GotNewMail);
            MailSyncMessages(_connectionSettings.mailBoxName, 9);  //9 is um transparent send and get mail
            System.Threading.Thread.Sleep(2000);
            UpdateConnectionStatus(ConnectionStatus.Connected);
        }

        private void _imapClient_GotMessage(string Message)
        {
            PrintMessage(Message, "ImapHelper");
        }

        /// <summary>
        /// Stores the status first, then updates the label, the icons and the first-time hiding on
        /// the UI thread. A caller on another thread blocks in Invoke until the delegate has run.
        /// </summary>
        private void UpdateConnectionStatus(ConnectionStatus input)
        {
            _ConnectionStatus = input;

            if (labelCurrentStatus.InvokeRequired)
            {
                ThreadStart safeNotifyCaller = delegate
                {
                    labelCurrentStatus.Text = _ConnectionStatus.ToString();

                    System.Reflection.Module[] modules = this.GetType().Assembly.GetModules();
                    string root = modules[0].FullyQualifiedName;
                    string fileName = modules[0].Name;
                    switch (input)
                    {
                        case ConnectionStatus.Disconnected:
                            {
                                string s2 = root.Replace(fileName, "notifyred.ico");
                                _notifyIcon.Icon = new Icon(s2);
                                break;
                            }
                        case ConnectionStatus.Connected:
                            {
                                // The first Connected status hides the form when _HideForm is true
                                // and minimizes it otherwise.
                                if (_HideAtStart)
                                {
                                    _HideAtStart = false;

                                    if (_HideForm)
                                        this.Visible = false;
                                    else
                                        ShowWindow(this.Handle, SW_MINIMIZED);

                                    
                                }
                                string s2 = root.Replace(fileName, "notifygreen.ico");
                                _notifyIcon.Icon = new Icon(s2);
                                break;
                            }
                        case ConnectionStatus.GotNewMail:
                            {
                                string s2 = root.Replace(fileName, "notifyyellow.ico");
                                _notifyIcon.Icon = new Icon(s2);
                                break;
                            }
                    }
                    _notifyIcon.Visible = true;
                    PrintMessage("Current Status Changed to: " + _ConnectionStatus.ToString(), Name);
                };
                labelCurrentStatus.Invoke(safeNotifyCaller);
            }
            else
            {

                labelCurrentStatus.Text = _ConnectionStatus.ToString();

                System.Reflection.Module[] modules = this.GetType().Assembly.GetModules();
                string root = modules[0].FullyQualifiedName;
                string fileName = modules[0].Name;
                switch (input)
                {
                    case ConnectionStatus.Disconnected:
                        {
                            string s2 = root.Replace(fileName, "notifyred.ico");
                            _notifyIcon.Icon = new Icon(s2);
                            // Only this direct branch also sets the form's own icon, and only on a
                            // switch to Disconnected.
                            this.Icon = new Icon(s2);
                            break;
                        }
                    case ConnectionStatus.Connected:
                        {
                            if (_HideAtStart)
                            {
                                _HideAtStart = false;

                                if (_HideForm)
                                    this.Visible = false;
                                else
                                    ShowWindow(this.Handle, SW_MINIMIZED);
                            }
                            string s2 = root.Replace(fileName, "notifygreen.ico");
                            _notifyIcon.Icon = new Icon(s2);
                            break;
                        }
                    case ConnectionStatus.GotNewMail:
                        {
                            string s2 = root.Replace(fileName, "notifyyellow.ico");
                            _notifyIcon.Icon = new Icon(s2);
                            break;
                        }
                }
                _notifyIcon.Visible = true;
                PrintMessage("Current Status Changed to: " + _ConnectionStatus.ToString(), Name);
            }
        }



        /// <summary>
        /// Lines are wrapped at 33 characters, breaking at the last space within that window.
        /// Worked example: for a 50-character message with a space at index 20, the break "\r\n  "
        /// is inserted at 20, and the next check starts at 57, past the inserted break and past the
        /// end, so the loop stops.
        /// </summary>
        public void PrintMessage(string Message, string callingClass)
        {
            //Tested with WM6Pro, 33 work fine, 34 doesn't work
            //16 characters get lost, so they're not displayed in the trim
            int maxLength = 33;
            // Messages of 33 characters or fewer are kept whole.
            if (Message.Length > maxLength)
            {
                int letter = maxLength;
                while(letter < Message.Length)
                {
                    // Searches backward from index letter over up to 33 characters. If no space is
                    // found, the break is forced at letter and splits a word.
                    int space = Message.LastIndexOf(" ", letter, maxLength);
                    if (space != -1)
                    {
                        letter = space;
                    }
                    Message = Message.Insert(letter, "\r\n  ");
                    // Skipping the four inserted characters keeps the next search off them.
                    letter += maxLength + 4;
                }
                
                
            }

            // Both branches build the same entry. This one runs the work on the text box's thread
            // and waits until it is done.
            if (textBoxMessages.InvokeRequired)
            {
                ThreadStart safePrinter = delegate
                {
                    string ValueLines = DateTime.Now.ToShortDateString() + ":" + DateTime.Now.ToLongTimeString();
                    // Each entry is a date-and-time line with its source, followed by the indented
                    // message.
                    ValueLines += "::" + callingClass + "\r\n   " + Message + "\r\n";
                    System.Diagnostics.Debug.WriteLine(ValueLines);

                    // The older text is appended after the new entry, so the newest entry is at
                    // the top. The debug output above receives only the new entry.
                    ValueLines += textBoxMessages.Text;

                    // Truncation keeps the first 5000 characters, so the oldest entries at the
                    // bottom are dropped.
                    if (ValueLines.Length > 5000) //cap the messages screen
                    {
                        ValueLines = ValueLines.Substring(0, 5000);
                    }
                    textBoxMessages.Text = ValueLines;
                    textBoxMessages.Invalidate();

                };
                // Invoked through the checked control: while OnLoad runs, Mono's form runs an Invoke
                // on the calling thread.
                textBoxMessages.Invoke(safePrinter);
            }
            else
            {
                string ValueLines = DateTime.Now.ToShortDateString() + ":" + DateTime.Now.ToLongTimeString();
                ValueLines += "::" + callingClass + "\r\n   " + Message + "\r\n";
                System.Diagnostics.Debug.WriteLine(ValueLines);

                ValueLines += textBoxMessages.Text;

                if (ValueLines.Length > 5000) //cap the messages screen
                {
                    ValueLines = ValueLines.Substring(0, 5000);
                }
                textBoxMessages.Text = ValueLines;
                textBoxMessages.Invalidate();


            }
            


        }


        /// <summary>
        /// Clamps the value to the range 2 to 30 and stores it as a string: 35 is saved as 30 and 0
        /// as 2. A registry failure is only logged.
        /// </summary>
        private void setTimeoutValue(int value)
        {
            //from testing emulator in WM 5
            //2 = lost immediately
            //8 = lost after 2 no break, and once after break
            //10/12 = both okay

            if (value > 30) //if lagtimeout is too high, it wont send new mail until it disconnects normally
                value = 30;

            if (value < 2) //don't let it get less than 2 or it will lose connectivity before setting up idle
                value = 2;

            try
            {
                string base1 = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                Microsoft.Win32.Registry.SetValue(base1, "TimeoutValue", value.ToString());
            }
            catch
            {
                PrintMessage("error saving to registry", Name);
            }
        }

        /// <summary>
        /// Reads TimeoutValue and falls back to 8 when the key or value is missing or the text
        /// isn't a number, logging each fallback. The result goes to the ImapClient constructor and
        /// is the base of ImapLoop's adjustments.
        /// </summary>
        private int getTimeoutValue()
        {
            int returnValue = 8; //default

            try
            {
                string base1 = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                // "-1" marks a missing value and a null result marks a missing key; both take the
                // catch path.
                string s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "TimeoutValue", "-1");
                if (s1 != null)
                {
                    if (s1 != "-1")
                    {
                        returnValue = Convert.ToInt32(s1);
                    }
                    else
                    {
                        throw new Exception("Value not found");
                    }
                }
                else
                {
                    throw new Exception("null input");
                }
            }
            catch
            {
                PrintMessage("Error reading from registry, using default 8 minutes", Name);
            }
            
            return returnValue;
        }

        #region Trouble Sections
        //every minute, check the registry
        //Check 
        //  -If RunAsService
        //  -If uninstalled, Assume IDLE shut off
        //  -Somehow check of the socket died
        private void SystemWatcher()
        {
            // The first check comes one minute after start. The loop ends as soon as a check
            // returns false, and no code here starts the watcher again.
            System.Threading.Thread.Sleep(60000);
            while(_StatusTimer_Tick())
            {
                System.Threading.Thread.Sleep(60000);
            }
        }

        // This runs on the watcher thread, so the window is closed on its own thread through Invoke.
        private bool _StatusTimer_Tick()
        {
            // Returns true to keep watching. It returns false when the status is Disconnected,
            // when a registry value is missing, when IMAPRunning is false, or when the socket is
            // dead; the first three of these close the form, and each exception other than
            // NullReferenceException ends the watcher thread.
            try
            {
                if (_ConnectionStatus == ConnectionStatus.Disconnected)
                {
                    return false;
                }
                string base1 = "HKEY_CURRENT_USER\\Software\\SyteRia\\ES Settings";
                // Mono keeps a key's values while a handle to it is open, and the static calls leave
                // theirs open: closing a write and a read handle makes the reads below load what the
                // scheduler wrote since (Flush first saves this program's own writes).
                Microsoft.Win32.RegistryKey settings = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings", true);
                // The handle reopening happens only when the key exists. Without the key, the
                // reads below return null and lead to closing the form.
                if (settings != null)
                {
                    settings.Flush();
                    settings.Close();
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\SyteRia\\ES Settings").Close();
                }
                // Mono returns the default, not null, for a missing key, so null is the default.
                string s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "IMAPIDLE", null);
                if (s1 == null)
                {
                    PrintMessage("Registry not setup, Please run the Email Settings program", Name);
                    this.Invoke(new ThreadStart(this.Close));
                    return false;
                }
                s1 = (string)Microsoft.Win32.Registry.GetValue(base1, "IMAPRunning", null);
                if (s1 == null)
                {
                    PrintMessage("Registry not setup, make sure you run Email Settings, and save your settings", Name);
                    this.Invoke(new ThreadStart(this.Close));
                    return false;
                }
                // True keeps the session under watch; False starts the shutdown.
                if (Convert.ToBoolean(s1))
                {
                    if (_imapClient.SocketStatus())
                    {
                        PrintMessage("Systems Check OK", Name);
                        return true;
                    }
                    else
                    {
                        PrintMessage("Systems check shows socket is dead, restarting", Name);
                        // After this disconnect the watcher stops, so later sessions get no socket
                        // checks from it.
                        _imapClient.Disconnect();
                        return false;
                    }
                }
                else
                {

                    PrintMessage("Imap Idle is scheduled to close, starting shutdown", Name);
                    this.Invoke(new ThreadStart(this.Close));
                    return false;
                }
            }
            catch (NullReferenceException)
            {
                // Reached for instance when there is no client yet; watching carries on.
                PrintMessage("Null reference from Systemcheck", Name);
                return true;
            }
        }

        #endregion

        private void ServiceForm_Load(object sender, EventArgs e)
        {

        }

        private void buttonSend_Click(object sender, EventArgs e)
        {
            
            // Sends the typed text only while the status is Connected. The send controls start out
            // hidden.
            if (_ConnectionStatus == ConnectionStatus.Connected)
            {
                _imapClient.Send(textBoxSendMessage.Text);
            }
            else
            {
                PrintMessage("Can't Send, Not Connected", Name);
            }
        }

        private void menuItemExit_Click(object sender, EventArgs e)
        {
            this.Close();
            
        }

        private void menuItemConfirm_Click(object sender, EventArgs e)
        {
            // A live socket gets its IDLE reset, and a dead one is disconnected.
            if(_imapClient.SocketStatus())
            {
                PrintMessage("Socket returned OK, resetting IDLE", "GLib");
                _imapClient.ResetIdle();
            }
            else
            {
                PrintMessage("Socket returned Error, resetting connection", "Glib");
                _imapClient.Disconnect();
            }
        }

        /// <summary>
        /// Any failure from Abort, Disconnect or the restart is only logged. StartNewSession reruns
        /// the whole sequence of network test, settings, client and thread.
        /// </summary>
        private void menuItemReconnect_Click(object sender, EventArgs e)
        {
            try
            {
                // The old client thread is stopped and its connection closed first, so two loops
                // never hold sessions at the same time.
                _clientThread.Abort();
                _imapClient.Disconnect();
                StartNewSession();
            }
            catch (Exception ex)
            {
                PrintMessage("Error Reconnecting: " + ex.Message, Name);
            }	
        }

        /// <summary>
        /// Makes the same hide-or-minimize choice as the first Connected status.
        /// </summary>
        private void menuItemHide_Click(object sender, EventArgs e)
        {
            //hide the IdleService from the user
            if (_HideForm)
                this.Visible = false;
            else
                ShowWindow(this.Handle, SW_MINIMIZED);
        }

        private void checkBoxSendMessages_CheckStateChanged(object sender, EventArgs e)
        {
            // The send box and the button are enabled or disabled together, following the check
            // box.
            if (checkBoxSendMessages.Checked)
            {
                //enable the send windows
                textBoxSendMessage.Enabled = true;
                buttonSend.Enabled = true;
            }
            else
            {
                //disable the send
                textBoxSendMessage.Enabled = false;
                buttonSend.Enabled = false;
            }
        }

        
    }
}
