namespace EmailSchedulerSettings {
    public partial class Form1 {
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.MenuItem menuItem1;
        private System.Windows.Forms.MenuItem menuItem2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.DateTimePicker dtpStart;
        private System.Windows.Forms.DateTimePicker dtpEndTime;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button btnSetup;
        private System.Windows.Forms.DateTimePicker dtpEndWE;
        private System.Windows.Forms.DateTimePicker dtpStartWE;

        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.panel1 = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.dtpStart = new System.Windows.Forms.DateTimePicker();
            this.dtpEndTime = new System.Windows.Forms.DateTimePicker();
            this.button1 = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.btnSetup = new System.Windows.Forms.Button();
            this.dtpEndWE = new System.Windows.Forms.DateTimePicker();
            this.dtpStartWE = new System.Windows.Forms.DateTimePicker();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItem1);
            this.mainMenu1.MenuItems.Add(this.menuItem2);
            // 
            // menuItem1
            // 
            this.menuItem1.Text = "Save";
            this.menuItem1.Click += new System.EventHandler(this.menuItem1_Click);
            // 
            // menuItem2
            // 
            this.menuItem2.Text = "Cancel";
            this.menuItem2.Click += new System.EventHandler(this.menuItem2_Click);
            // 
            // panel1
            // 
            this.panel1.AutoScroll = true;
            this.panel1.Location = new System.Drawing.Point(0, 92);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(240, 176);
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.label1.ForeColor = System.Drawing.Color.DarkRed;
            this.label1.Location = new System.Drawing.Point(50, 21);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(73, 20);
            this.label1.Text = "Start Time";
            // 
            // label2
            // 
            this.label2.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.label2.ForeColor = System.Drawing.Color.DarkRed;
            this.label2.Location = new System.Drawing.Point(155, 21);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(80, 20);
            this.label2.Text = "End Time";
            // 
            // dtpStart
            // 
            this.dtpStart.CustomFormat = "h:mm tt ";
            this.dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.Time;
            this.dtpStart.Location = new System.Drawing.Point(36, 36);
            this.dtpStart.Name = "dtpStart";
            this.dtpStart.ShowUpDown = true;
            this.dtpStart.Size = new System.Drawing.Size(100, 22);
            this.dtpStart.TabIndex = 4;
            this.dtpStart.Value = new System.DateTime(2008, 10, 21, 0, 0, 0, 0);
            // 
            // dtpEndTime
            // 
            this.dtpEndTime.CustomFormat = "h:mm tt ";
            this.dtpEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Time;
            this.dtpEndTime.Location = new System.Drawing.Point(138, 36);
            this.dtpEndTime.Name = "dtpEndTime";
            this.dtpEndTime.ShowUpDown = true;
            this.dtpEndTime.Size = new System.Drawing.Size(99, 22);
            this.dtpEndTime.TabIndex = 5;
            this.dtpEndTime.Value = new System.DateTime(2008, 10, 21, 12, 0, 0, 0);
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.MistyRose;
            this.button1.ForeColor = System.Drawing.Color.DarkRed;
            this.button1.Location = new System.Drawing.Point(7, 2);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(89, 20);
            this.button1.TabIndex = 9;
            this.button1.Text = "Help";
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(0, 39);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(44, 20);
            this.label3.Text = "Week";
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(0, 59);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(39, 30);
            this.label4.Text = "Week End";
            // 
            // btnSetup
            // 
            this.btnSetup.BackColor = System.Drawing.Color.MistyRose;
            this.btnSetup.ForeColor = System.Drawing.Color.DarkRed;
            this.btnSetup.Location = new System.Drawing.Point(129, 2);
            this.btnSetup.Name = "btnSetup";
            this.btnSetup.Size = new System.Drawing.Size(90, 20);
            this.btnSetup.TabIndex = 16;
            this.btnSetup.Text = "Options";
            this.btnSetup.Click += new System.EventHandler(this.btnSetup_Click);
            // 
            // dtpEndWE
            // 
            this.dtpEndWE.CustomFormat = "h:mm tt ";
            this.dtpEndWE.Format = System.Windows.Forms.DateTimePickerFormat.Time;
            this.dtpEndWE.Location = new System.Drawing.Point(138, 64);
            this.dtpEndWE.Name = "dtpEndWE";
            this.dtpEndWE.ShowUpDown = true;
            this.dtpEndWE.Size = new System.Drawing.Size(99, 22);
            this.dtpEndWE.TabIndex = 18;
            this.dtpEndWE.Value = new System.DateTime(2008, 10, 21, 12, 0, 0, 0);
            // 
            // dtpStartWE
            // 
            this.dtpStartWE.CustomFormat = "h:mm tt ";
            this.dtpStartWE.Format = System.Windows.Forms.DateTimePickerFormat.Time;
            this.dtpStartWE.Location = new System.Drawing.Point(36, 64);
            this.dtpStartWE.Name = "dtpStartWE";
            this.dtpStartWE.ShowUpDown = true;
            this.dtpStartWE.Size = new System.Drawing.Size(100, 22);
            this.dtpStartWE.TabIndex = 17;
            this.dtpStartWE.Value = new System.DateTime(2008, 10, 21, 0, 0, 0, 0);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.Controls.Add(this.dtpEndWE);
            this.Controls.Add(this.dtpStartWE);
            this.Controls.Add(this.btnSetup);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.dtpEndTime);
            this.Controls.Add(this.dtpStart);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label3);
            this.Menu = this.mainMenu1;
            this.Name = "Form1";
            this.Text = "Email Settings";
            this.ResumeLayout(false);
        }
    }
}
