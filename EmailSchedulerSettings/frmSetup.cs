using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace EmailSchedulerSettings {
    public partial class frmSetup : System.Windows.Forms.Form {
        /// <summary>
        /// Seven characters from Sunday, '1' for a day that uses the weekday ("Week") times and '0'
        /// for one that uses the weekend times.
        /// </summary>
        public string strDaysOfWeek;
        private CheckBox[] days;

        public frmSetup(string strDaysOfWeek, List<AccountControl> accounts) {
            InitializeComponent();
            days = new CheckBox[] { checkBoxSunday, checkBoxMonday, checkBoxTuesday, checkBoxWednesday, checkBoxThursday, checkBoxFriday, checkBoxSaturday };

            // Nothing saved yet: Monday to Friday are weekdays.
            if (strDaysOfWeek == "") {
                strDaysOfWeek = "0111110";
            }
            this.strDaysOfWeek = strDaysOfWeek;
            for (int i = 0; i < days.Length; i++) {
                days[i].Checked = strDaysOfWeek[i] == '1';
            }

            // Only IMAP-capable accounts can be watched by the IDLE service.
            foreach (AccountControl account in accounts) {
                if (account.IMAPCap) {
                    comboBoxAccounts.Items.Add(account);
                }
            }
            if (comboBoxAccounts.Items.Count > 0) {
                comboBoxAccounts.SelectedIndex = 0;
            }
        }

        private void comboBoxAccounts_SelectedIndexChanged(object sender, EventArgs e) {
            AccountControl account = (AccountControl)comboBoxAccounts.SelectedItem;
            textBoxServerAddress.Text = account.inServer;
            textBoxUserName.Text = account.UserName;
        }

        private void menuItemOK_Click(object sender, EventArgs e) {
            strDaysOfWeek = "";
            foreach (CheckBox day in days) {
                strDaysOfWeek += day.Checked ? "1" : "0";
            }
            this.DialogResult = DialogResult.OK;
        }

        private void menuItemCancel_Click(object sender, EventArgs e) {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
