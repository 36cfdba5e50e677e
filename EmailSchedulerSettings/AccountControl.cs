/*
 * Represents one account row: the checkbox caption shows the account name and its check state is
 * mirrored into isChecked, and each combo box's selection is turned into a minute count stored as
 * text in StartLinger or EndLinger. The designer half builds the controls, fills both lists with
 * the same nine options and attaches these handlers.
 */
using System;
using System.Windows.Forms;

namespace EmailSchedulerSettings
{
public partial class AccountControl : UserControl
{
public String AccountName = "";
public String StartLinger = "";
public String EndLinger = "";
public String GUID = "";
public Boolean isChecked = false;
public Boolean IMAPCap = false;
public String inServer = "NA";
public String UserName = "";

public AccountControl(String accountName)
{
InitializeComponent();
this.AccountName = accountName;
this.cbAccountName.Text = AccountName;
}

public String GetAccountName
{
get {return this.AccountName; }
}

/// <summary>
/// Index order follows the designer's item list, so index 6 ("Every 2 hours") gives "120" and index
/// 8 ("Once a day") gives "1440"; an index of -1 (nothing selected) falls to the default and gives
/// "0".
/// </summary>
private void comStart_SelectedIndexChanged(object sender, EventArgs e)
{
switch (this.comStart.SelectedIndex)
{
case 0:
this.StartLinger = "0";
break;

case 1:
this.StartLinger = "5";
break;

case 2:
this.StartLinger = "10";
break;

case 3:
this.StartLinger = "15";
break;

case 4:
this.StartLinger = "30";
break;

case 5:
this.StartLinger = "60";
break;

case 6:
StartLinger = "120";
break;

case 7:
StartLinger = "240";
break;

case 8:
StartLinger = "1440";
break;

default:
StartLinger = "0";
break;
}
}

/// <summary>
/// Same index-to-minutes table as the start setting, so both lists must keep the same item order.
/// </summary>
private void comEndLinger_SelectedIndexChanged(object sender, EventArgs e)
{
switch (this.comEndLinger.SelectedIndex)
{
case 0:
EndLinger = "0";
break;

case 1:
EndLinger = "5";
break;

case 2:
EndLinger = "10";
break;

case 3:
EndLinger = "15";
break;

case 4:
EndLinger = "30";
break;

case 5:
EndLinger = "60";
break;

case 6:
EndLinger = "120";
break;

case 7:
EndLinger = "240";
break;

case 8:
EndLinger = "1440";
break;

default:
EndLinger = "0";
break;
}
}

/// <summary>
/// Keeps isChecked in step with the checkbox on every change.
/// </summary>
private void cbAccountName_CheckStateChanged(object sender, EventArgs e)
{
this.isChecked = this.cbAccountName.Checked;
}
}
}
