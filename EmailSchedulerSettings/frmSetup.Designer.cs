namespace EmailSchedulerSettings {
    public partial class frmSetup {
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItemOK;
        private System.Windows.Forms.MenuItem menuItemCancel;
        private System.Windows.Forms.Label labelDays;
        private System.Windows.Forms.CheckBox checkBoxSunday;
        private System.Windows.Forms.CheckBox checkBoxMonday;
        private System.Windows.Forms.CheckBox checkBoxTuesday;
        private System.Windows.Forms.CheckBox checkBoxWednesday;
        private System.Windows.Forms.CheckBox checkBoxThursday;
        private System.Windows.Forms.CheckBox checkBoxFriday;
        private System.Windows.Forms.CheckBox checkBoxSaturday;
        private System.Windows.Forms.Label labelAccount;
        private System.Windows.Forms.Label labelServer;
        private System.Windows.Forms.Label labelPort;
        private System.Windows.Forms.Label labelUserName;
        private System.Windows.Forms.Label labelPassword;
        public System.Windows.Forms.CheckBox checkBoxEnableIMAP;
        public System.Windows.Forms.ComboBox comboBoxAccounts;
        public System.Windows.Forms.TextBox textBoxServerAddress;
        public System.Windows.Forms.TextBox textBoxPortNumber;
        public System.Windows.Forms.TextBox textBoxUserName;
        public System.Windows.Forms.TextBox textBoxPassword;
        public System.Windows.Forms.CheckBox checkBoxDebug;
        public System.Windows.Forms.CheckBox checkBoxHideForm;

        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItemOK = new System.Windows.Forms.MenuItem();
            this.menuItemCancel = new System.Windows.Forms.MenuItem();
            this.labelDays = new System.Windows.Forms.Label();
            this.checkBoxSunday = new System.Windows.Forms.CheckBox();
            this.checkBoxMonday = new System.Windows.Forms.CheckBox();
            this.checkBoxTuesday = new System.Windows.Forms.CheckBox();
            this.checkBoxWednesday = new System.Windows.Forms.CheckBox();
            this.checkBoxThursday = new System.Windows.Forms.CheckBox();
            this.checkBoxFriday = new System.Windows.Forms.CheckBox();
            this.checkBoxSaturday = new System.Windows.Forms.CheckBox();
            this.labelAccount = new System.Windows.Forms.Label();
            this.labelServer = new System.Windows.Forms.Label();
            this.labelPort = new System.Windows.Forms.Label();
            this.labelUserName = new System.Windows.Forms.Label();
            this.labelPassword = new System.Windows.Forms.Label();
            this.checkBoxEnableIMAP = new System.Windows.Forms.CheckBox();
            this.comboBoxAccounts = new System.Windows.Forms.ComboBox();
            this.textBoxServerAddress = new System.Windows.Forms.TextBox();
            this.textBoxPortNumber = new System.Windows.Forms.TextBox();
            this.textBoxUserName = new System.Windows.Forms.TextBox();
            this.textBoxPassword = new System.Windows.Forms.TextBox();
            this.checkBoxDebug = new System.Windows.Forms.CheckBox();
            this.checkBoxHideForm = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItemOK);
            this.mainMenu1.MenuItems.Add(this.menuItemCancel);
            // 
            // menuItemOK
            // 
            this.menuItemOK.Text = "OK";
            this.menuItemOK.Click += new System.EventHandler(this.menuItemOK_Click);
            // 
            // menuItemCancel
            // 
            this.menuItemCancel.Text = "Cancel";
            this.menuItemCancel.Click += new System.EventHandler(this.menuItemCancel_Click);
            // 
            // labelDays
            // 
            this.labelDays.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.labelDays.ForeColor = System.Drawing.Color.DarkRed;
            this.labelDays.Location = new System.Drawing.Point(4, 2);
            this.labelDays.Name = "labelDays";
            this.labelDays.Size = new System.Drawing.Size(233, 18);
            this.labelDays.Text = "Days that use the Week times";
            // 
            // checkBoxSunday
            // 
            this.checkBoxSunday.Location = new System.Drawing.Point(2, 20);
            this.checkBoxSunday.Name = "checkBoxSunday";
            this.checkBoxSunday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxSunday.TabIndex = 0;
            this.checkBoxSunday.Text = "Su";
            // 
            // checkBoxMonday
            // 
            this.checkBoxMonday.Location = new System.Drawing.Point(36, 20);
            this.checkBoxMonday.Name = "checkBoxMonday";
            this.checkBoxMonday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxMonday.TabIndex = 1;
            this.checkBoxMonday.Text = "Mo";
            // 
            // checkBoxTuesday
            // 
            this.checkBoxTuesday.Location = new System.Drawing.Point(70, 20);
            this.checkBoxTuesday.Name = "checkBoxTuesday";
            this.checkBoxTuesday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxTuesday.TabIndex = 2;
            this.checkBoxTuesday.Text = "Tu";
            // 
            // checkBoxWednesday
            // 
            this.checkBoxWednesday.Location = new System.Drawing.Point(104, 20);
            this.checkBoxWednesday.Name = "checkBoxWednesday";
            this.checkBoxWednesday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxWednesday.TabIndex = 3;
            this.checkBoxWednesday.Text = "We";
            // 
            // checkBoxThursday
            // 
            this.checkBoxThursday.Location = new System.Drawing.Point(138, 20);
            this.checkBoxThursday.Name = "checkBoxThursday";
            this.checkBoxThursday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxThursday.TabIndex = 4;
            this.checkBoxThursday.Text = "Th";
            // 
            // checkBoxFriday
            // 
            this.checkBoxFriday.Location = new System.Drawing.Point(172, 20);
            this.checkBoxFriday.Name = "checkBoxFriday";
            this.checkBoxFriday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxFriday.TabIndex = 5;
            this.checkBoxFriday.Text = "Fr";
            // 
            // checkBoxSaturday
            // 
            this.checkBoxSaturday.Location = new System.Drawing.Point(206, 20);
            this.checkBoxSaturday.Name = "checkBoxSaturday";
            this.checkBoxSaturday.Size = new System.Drawing.Size(34, 20);
            this.checkBoxSaturday.TabIndex = 6;
            this.checkBoxSaturday.Text = "Sa";
            // 
            // checkBoxEnableIMAP
            // 
            this.checkBoxEnableIMAP.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.checkBoxEnableIMAP.ForeColor = System.Drawing.Color.DarkRed;
            this.checkBoxEnableIMAP.Location = new System.Drawing.Point(2, 44);
            this.checkBoxEnableIMAP.Name = "checkBoxEnableIMAP";
            this.checkBoxEnableIMAP.Size = new System.Drawing.Size(233, 20);
            this.checkBoxEnableIMAP.TabIndex = 7;
            this.checkBoxEnableIMAP.Text = "Enable IMAP IDLE";
            // 
            // labelAccount
            // 
            this.labelAccount.Location = new System.Drawing.Point(2, 70);
            this.labelAccount.Name = "labelAccount";
            this.labelAccount.Size = new System.Drawing.Size(70, 20);
            this.labelAccount.Text = "Account";
            // 
            // comboBoxAccounts
            // 
            this.comboBoxAccounts.Location = new System.Drawing.Point(74, 68);
            this.comboBoxAccounts.Name = "comboBoxAccounts";
            this.comboBoxAccounts.Size = new System.Drawing.Size(162, 22);
            this.comboBoxAccounts.TabIndex = 8;
            this.comboBoxAccounts.DisplayMember = "GetAccountName";
            this.comboBoxAccounts.SelectedIndexChanged += new System.EventHandler(this.comboBoxAccounts_SelectedIndexChanged);
            // 
            // labelServer
            // 
            this.labelServer.Location = new System.Drawing.Point(2, 96);
            this.labelServer.Name = "labelServer";
            this.labelServer.Size = new System.Drawing.Size(70, 20);
            this.labelServer.Text = "Server";
            // 
            // textBoxServerAddress
            // 
            this.textBoxServerAddress.Location = new System.Drawing.Point(74, 94);
            this.textBoxServerAddress.Name = "textBoxServerAddress";
            this.textBoxServerAddress.Size = new System.Drawing.Size(162, 22);
            this.textBoxServerAddress.TabIndex = 9;
            // 
            // labelPort
            // 
            this.labelPort.Location = new System.Drawing.Point(2, 122);
            this.labelPort.Name = "labelPort";
            this.labelPort.Size = new System.Drawing.Size(70, 20);
            this.labelPort.Text = "Port";
            // 
            // textBoxPortNumber
            // 
            this.textBoxPortNumber.Location = new System.Drawing.Point(74, 120);
            this.textBoxPortNumber.Name = "textBoxPortNumber";
            this.textBoxPortNumber.Size = new System.Drawing.Size(162, 22);
            this.textBoxPortNumber.TabIndex = 10;
            this.textBoxPortNumber.Text = "993";
            // 
            // labelUserName
            // 
            this.labelUserName.Location = new System.Drawing.Point(2, 148);
            this.labelUserName.Name = "labelUserName";
            this.labelUserName.Size = new System.Drawing.Size(70, 20);
            this.labelUserName.Text = "User Name";
            // 
            // textBoxUserName
            // 
            this.textBoxUserName.Location = new System.Drawing.Point(74, 146);
            this.textBoxUserName.Name = "textBoxUserName";
            this.textBoxUserName.Size = new System.Drawing.Size(162, 22);
            this.textBoxUserName.TabIndex = 11;
            // 
            // labelPassword
            // 
            this.labelPassword.Location = new System.Drawing.Point(2, 174);
            this.labelPassword.Name = "labelPassword";
            this.labelPassword.Size = new System.Drawing.Size(70, 20);
            this.labelPassword.Text = "Password";
            // 
            // textBoxPassword
            // 
            this.textBoxPassword.Location = new System.Drawing.Point(74, 172);
            this.textBoxPassword.Name = "textBoxPassword";
            this.textBoxPassword.Size = new System.Drawing.Size(162, 22);
            this.textBoxPassword.TabIndex = 12;
            this.textBoxPassword.PasswordChar = '*';
            // 
            // checkBoxDebug
            // 
            this.checkBoxDebug.Location = new System.Drawing.Point(2, 198);
            this.checkBoxDebug.Name = "checkBoxDebug";
            this.checkBoxDebug.Size = new System.Drawing.Size(233, 20);
            this.checkBoxDebug.TabIndex = 13;
            this.checkBoxDebug.Text = "Debug (log to debug.txt)";
            // 
            // checkBoxHideForm
            // 
            this.checkBoxHideForm.Checked = true;
            this.checkBoxHideForm.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxHideForm.Location = new System.Drawing.Point(2, 220);
            this.checkBoxHideForm.Name = "checkBoxHideForm";
            this.checkBoxHideForm.Size = new System.Drawing.Size(233, 20);
            this.checkBoxHideForm.TabIndex = 14;
            this.checkBoxHideForm.Text = "Hide the service window";
            // 
            // frmSetup
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.Controls.Add(this.checkBoxHideForm);
            this.Controls.Add(this.checkBoxDebug);
            this.Controls.Add(this.textBoxPassword);
            this.Controls.Add(this.textBoxUserName);
            this.Controls.Add(this.textBoxPortNumber);
            this.Controls.Add(this.textBoxServerAddress);
            this.Controls.Add(this.comboBoxAccounts);
            this.Controls.Add(this.checkBoxEnableIMAP);
            this.Controls.Add(this.labelPassword);
            this.Controls.Add(this.labelUserName);
            this.Controls.Add(this.labelPort);
            this.Controls.Add(this.labelServer);
            this.Controls.Add(this.labelAccount);
            this.Controls.Add(this.checkBoxSaturday);
            this.Controls.Add(this.checkBoxFriday);
            this.Controls.Add(this.checkBoxThursday);
            this.Controls.Add(this.checkBoxWednesday);
            this.Controls.Add(this.checkBoxTuesday);
            this.Controls.Add(this.checkBoxMonday);
            this.Controls.Add(this.checkBoxSunday);
            this.Controls.Add(this.labelDays);
            this.Menu = this.mainMenu1;
            this.Name = "frmSetup";
            this.Text = "Options";
            this.ResumeLayout(false);
        }
    }
}
