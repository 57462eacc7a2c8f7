/*
 * A fixed-size dialog that shows one processor runtime configuration and passes the cashier's
 * input outward through its events, acting on none of it itself. The constructor builds three
 * labelled groups, each a text box and a button whose click raises one event with that box's
 * current text, plus a manual entry button and a close button. Assigning
 * CurrentRuntimeConfiguration stores the new configuration and redraws the status label and the
 * online/offline button. ShowOnlineOptions hides or shows the first group only.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using IxtaLin.ca.renvolia;

namespace ca.renvolia.UI.RuntimeConfigurationConsole
{
    /// <summary>
    /// The processor options of the console: shows the runtime status that the console last read
    /// from the service (CurrentRuntimeConfiguration) and hands what the cashier enters back to the
    /// console through its events; the console confirms and sends each one to the service. The
    /// online/offline options show only when the console is configured for them (ShowOnlineOptions).
    /// </summary>
    public class QuanedorProcessorOptionsForm : Form
    {
        public event Action SetCardEntryOptions;
        public event Action<string> SetOfflineStatus;
        public event Action<string> SetOfflineTipAmount;
        public event Action<string> SetRefundAuthorizationCode;

        /// <summary>
        /// Starts as an empty configuration so ShowStatus, called from the constructor, has
        /// something to read; the setter keeps it non-null.
        /// </summary>
        private ProcessorRuntimeConfiguration _currentRuntimeConfiguration = new ProcessorRuntimeConfiguration();
        /// <summary>
        /// Kept apart from the group's Visible flag, because a control reports Visible as false
        /// while its form is not yet shown.
        /// </summary>
        private bool _showOnlineOptions;

        internal Label label_Status = new Label { Location = new Point(12, 12), Size = new Size(296, 40) };
        internal GroupBox groupBox_OnlineOptions;
        internal TextBox textBox_OfflineAuthorizationNumber = new TextBox();
        internal Button button_OnlineStatus = new Button();
        internal TextBox textBox_TipAmount = new TextBox();
        internal Button button_SetTipAmount = new Button { Text = "Set Tip" };
        internal TextBox textBox_RefundAuthorizationCode = new TextBox();
        internal Button button_SetRefundAuthorizationCode = new Button { Text = "Set Code" };
        internal Button button_ManualCardEntry = new Button { Text = "Manual Card Entry", Location = new Point(12, 232), Size = new Size(140, 26) };
        /// <summary>
        /// DialogResult.Cancel together with CancelButton makes both this button and the Escape key
        /// end a modal ShowDialog with Cancel.
        /// </summary>
        internal Button button_Close = new Button { Text = "Close", Location = new Point(233, 266), Size = new Size(75, 26), DialogResult = DialogResult.Cancel };

        public QuanedorProcessorOptionsForm()
        {
            Text = "Processor Options";
            ClientSize = new Size(320, 304);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            CancelButton = button_Close;

            // Only this group is kept in a field, because ShowOnlineOptions toggles it; the tops
            // 58, 116 and 174 stack groups 52 high with 6 pixels between them.
            groupBox_OnlineOptions = Group("Offline authorization number", 58, textBox_OfflineAuthorizationNumber, button_OnlineStatus,
                delegate { SetOfflineStatus?.Invoke(textBox_OfflineAuthorizationNumber.Text); });
            Group("Tip for the next transaction", 116, textBox_TipAmount, button_SetTipAmount,
                delegate { SetOfflineTipAmount?.Invoke(textBox_TipAmount.Text); });
            Group("Refund authorization code", 174, textBox_RefundAuthorizationCode, button_SetRefundAuthorizationCode,
                delegate { SetRefundAuthorizationCode?.Invoke(textBox_RefundAuthorizationCode.Text); });
            button_ManualCardEntry.Click += delegate { SetCardEntryOptions?.Invoke(); };
            Controls.AddRange(new Control[] { label_Status, button_ManualCardEntry, button_Close });

            // Runs through the property so the field and the group's visibility start out
            // matching.
            ShowOnlineOptions = false;
            ShowStatus();
        }

        public bool ShowOnlineOptions
        {
            get { return _showOnlineOptions; }
            // The chained assignment gives the group's Visible and the field the same value.
            set { _showOnlineOptions = groupBox_OnlineOptions.Visible = value; }
        }

        public ProcessorRuntimeConfiguration CurrentRuntimeConfiguration
        {
            get { return _currentRuntimeConfiguration; }
            set
            {
                // A null assignment falls back to an empty configuration, so later reads and
                // ShowStatus never meet null.
                _currentRuntimeConfiguration = value ?? new ProcessorRuntimeConfiguration();
                ShowStatus();
            }
        }

        /// <summary>
        /// Places the text box and button inside a new group at (12, top), wires the click handler
        /// and adds the group to the form; each handler reads its box's text at click time, not
        /// when wired.
        /// </summary>
        private GroupBox Group(string text, int top, TextBox textBox, Button button, EventHandler click)
        {
            GroupBox group = new GroupBox { Text = text, Location = new Point(12, top), Size = new Size(296, 52) };
            textBox.Location = new Point(8, 20);
            textBox.Size = new Size(150, 20);
            button.Location = new Point(166, 18);
            button.Size = new Size(122, 24);
            button.Click += click;
            group.Controls.Add(textBox);
            group.Controls.Add(button);
            Controls.Add(group);
            return group;
        }

        /// <summary>Offline mode is left with the next click; going offline needs the authorization number.</summary>
        private void ShowStatus()
        {
            bool offline = _currentRuntimeConfiguration.UseOfflineMode;
            label_Status.Text = string.Format("Payment processing: {0}\r\nManual card entry for the next transaction: {1}",
                offline ? "OFFLINE (authorization " + _currentRuntimeConfiguration.OfflineAuthorizationNumber + ")" : "ONLINE",
                _currentRuntimeConfiguration.UseManualCardEntryMode ? "on" : "off");
            button_OnlineStatus.Text = offline ? "Go ONLINE" : "Go OFFLINE";
            // While offline the box is locked, so its number can only be changed before going
            // offline.
            textBox_OfflineAuthorizationNumber.Enabled = !offline;
        }
    }
}
