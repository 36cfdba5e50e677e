using System;
using System.Windows.Forms;
using System.Drawing;

namespace EmailSchedulerSettings
{
partial class AccountControl
{
/// <summary>
/// Required designer variable.
/// </summary>
private System.ComponentModel.IContainer components = null;

/// <summary>
/// Clean up any resources being used.
/// </summary>
/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
protected override void Dispose(bool disposing)
{
if (disposing && (components != null))
{
components.Dispose();
}
base.Dispose(disposing);
}

/// <summary>
/// Required method for Designer support - do not modify
/// the contents of this method with the code editor.
/// </summary>
private void InitializeComponent()
{
this.cbAccountName = new System.Windows.Forms.CheckBox();
this.comStart = new System.Windows.Forms.ComboBox();
this.comEndLinger = new System.Windows.Forms.ComboBox();
this.label1 = new System.Windows.Forms.Label();
this.label2 = new System.Windows.Forms.Label();

SuspendLayout();
// cbAccountName
this.cbAccountName.Font = new Font("Tahoma", 10, FontStyle.Bold);
this.cbAccountName.ForeColor = Color.DarkRed;
this.cbAccountName.Location = new System.Drawing.Point(13, 1);
this.cbAccountName.Name = "cbAccountName";
this.cbAccountName.Size = new System.Drawing.Size(207, 16);
this.cbAccountName.TabIndex = 0;
this.cbAccountName.Text = "Account Name";
this.cbAccountName.CheckStateChanged += new System.EventHandler(cbAccountName_CheckStateChanged);
// comStart
this.comStart.ForeColor = Color.Maroon;
this.comStart.Items.Add("Manually");
this.comStart.Items.Add("Every 5 minutes");
this.comStart.Items.Add("Every 10 minutes");
this.comStart.Items.Add("Every 15 minutes");
this.comStart.Items.Add("Every 30 minutes");
this.comStart.Items.Add("Every 60 minutes");
this.comStart.Items.Add("Every 2 hours");
this.comStart.Items.Add("Every 4 hours");
this.comStart.Items.Add("Once a day");
this.comStart.Location = new System.Drawing.Point(2, 29);
this.comStart.Name = "comStart";
this.comStart.Size = new System.Drawing.Size(110, 22);
this.comStart.TabIndex = 1;
this.comStart.SelectedIndexChanged += new System.EventHandler(this.comStart_SelectedIndexChanged);
// comEndLinger
this.comEndLinger.ForeColor = Color.Maroon;
this.comEndLinger.Items.Add("Manually");
this.comEndLinger.Items.Add("Every 5 minutes");
this.comEndLinger.Items.Add("Every 10 minutes");
this.comEndLinger.Items.Add("Every 15 minutes");
this.comEndLinger.Items.Add("Every 30 minutes");
this.comEndLinger.Items.Add("Every 60 minutes");
this.comEndLinger.Items.Add("Every 2 hours");
this.comEndLinger.Items.Add("Every 4 hours");
this.comEndLinger.Items.Add("Once a day");
this.comEndLinger.Location = new System.Drawing.Point(113, 29);
this.comEndLinger.Name = "comEndLinger";
this.comEndLinger.Size = new System.Drawing.Size(110, 22);
this.comEndLinger.TabIndex = 2;
this.comEndLinger.SelectedIndexChanged += new System.EventHandler(this.comEndLinger_SelectedIndexChanged);
//label1
this.label1.ForeColor = Color.DarkRed;
this.label1.Location = new System.Drawing.Point(17, 14);
this.label1.Name = "label1";
this.label1.Size = new System.Drawing.Size(78, 16);
this.label1.Text = "Start Setting";

//label2
this.label2.ForeColor = Color.DarkRed;
this.label2.Location = new System.Drawing.Point(131, 14);
this.label2.Name = "label2";
this.label2.Size = new System.Drawing.Size(73, 16);
this.label2.Text = "End Setting";

// AccountControl
this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
this.BackColor = Color.FromArgb(224, 224, 224);
this.Controls.Add(this.comEndLinger);
this.Controls.Add(this.comStart);
this.Controls.Add(this.cbAccountName);
this.Controls.Add(this.label2);
this.Controls.Add(this.label1);

this.Name = "AccountControl";
this.Size = new System.Drawing.Size(225, 54);

this.ResumeLayout(false);
}
public CheckBox cbAccountName;
public ComboBox comStart;
public ComboBox comEndLinger;
private Label label1;
private Label label2;
}
}
