/*
 * Shows a modal dialog where a user edits a RenvoliaSettings object: host address, port, timeout,
 * location and register ids, tip handling and a minimum credit amount. ConfigureSettings copies
 * the settings into the form's boxes through the LOCAL_ and GLOBAL_ properties, shows the dialog,
 * and copies the values back only when the dialog returns OK. The Save and Cancel buttons go
 * through SaveChanges and CancelChangeSettings. Both end in Close, and OnClosing runs
 * ValidateSettings again unless the cancel flag was set. ValidateSettings collects every error
 * into one message shown in a panel, rather than stopping at the first error.
 */
using System;
using System.Net;
using System.Windows.Forms;

namespace Galvatro.POS.Plugin.Renvolia.UI
{
    public class SettingsForm : Form
    {
        #region Instance Variables (2)

        /// <summary>
        /// Set only by CancelChangeSettings after the user confirms. OnClosing reads it to skip
        /// validation, so an abandoned edit can close even when fields are invalid.
        /// </summary>
        bool _cancelChanges = false;

        private System.Windows.Forms.Label label_Validation;

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button button_Cancel;
        private System.Windows.Forms.Button button_Save;
        private System.Windows.Forms.TextBox textBox_HostPort;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox textBox_HostIpAddress;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Panel panel_Validation;
        private System.Windows.Forms.TextBox textBox_RegisterId;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox textBox_LocationId;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox textBox_TipPLUNumber;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.CheckBox checkBox_TipAsOvercharge;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.TextBox textBox_Timeout;
        private System.Windows.Forms.CheckBox checkBox_DonationAsTip;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.ToolTip toolTip;
        private System.Windows.Forms.TextBox textBox_TipFunctionNumber;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.TextBox textbox_minimumCreditAmount;
        private System.Windows.Forms.Label label_minimumCreditAmount;
        /// <summary>
        /// Container that owns the tool tip component; Dispose releases it.
        /// </summary>
        private System.ComponentModel.IContainer components;
        #endregion Instance Variables

        #region Properties (16)

        public bool GLOBAL_DonationAsTip
        {
            get
            {
                return checkBox_DonationAsTip.Checked;
            }
            set
            {
                checkBox_DonationAsTip.Checked = value;
            }
        }

        public bool GLOBAL_TipAsOvertender
        {
            get
            {
                return checkBox_TipAsOvercharge.Checked;
            }
            set
            {
                checkBox_TipAsOvercharge.Checked = value;
            }
        }

        public string GLOBAL_TipFunctionNumber
        {
            get
            {
                return textBox_TipFunctionNumber.Text;
            }
            set
            {
                textBox_TipFunctionNumber.Text = value.Trim();
            }
        }

        public string GLOBAL_TipPLUNumber
        {
            get
            {
                return textBox_TipPLUNumber.Text;
            }
            set
            {
                textBox_TipPLUNumber.Text = value.Trim();
            }
        }

        /// <summary>
        /// Each string setter trims the incoming value before showing it, while the getter returns
        /// the box text as typed. The setter calls Trim on the value, so it needs a non-null
        /// string.
        /// </summary>
        public string LOCAL_HostIpAddress
        {
            get
            {
                return textBox_HostIpAddress.Text;
            }
            set
            {
                textBox_HostIpAddress.Text = value.Trim();
            }
        }

        public string LOCAL_HostPort
        {
            get
            {
                return textBox_HostPort.Text;
            }
            set
            {
                textBox_HostPort.Text = value.Trim();
            }
        }

        public string LOCAL_Timeout
        {
            get
            {
                return textBox_Timeout.Text;
            }
            set
            {
                textBox_Timeout.Text = value.Trim();
            }
        }

        public string LOCAL_LocationId
        {
            get
            {
                return textBox_LocationId.Text;
            }
            set
            {
                textBox_LocationId.Text = value.Trim();
            }
        }

        public string LOCAL_RegisterId
        {
            get
            {
                return textBox_RegisterId.Text;
            }
            set
            {
                textBox_RegisterId.Text = value.Trim();
            }
        }

        /// <summary>
        /// Holds the amount as decimal text in whole currency units. ConfigureSettings converts it
        /// to and from the stored integer count of hundredths.
        /// </summary>
        public string LOCAL_MinimumCreditAmout
        {
            get
            {
                return textbox_minimumCreditAmount.Text;
            }
            set
            {
                textbox_minimumCreditAmount.Text = value.Trim();
            }
        }
        #endregion Properties

        #region Constructors (1)

        public SettingsForm()
            : base()
        {
            // InitializeComponent must run first because AssignToolTips and SubscribeEvents use
            // the controls it creates, and those are null before it runs.
            InitializeComponent();
            AssignToolTips();
            SubscribeEvents();
        }

        #endregion Constructors

        #region Delegates and Events (2)

        // Events (2) 

        /// <summary>
        /// On Closing form, check to see if we're cancelling everything - and then
        /// - if the settings are valid before allowing form to close
        /// </summary>
        /// <param name="e"></param>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // Validation runs on every close that is not flagged as abandoned. This includes the
            // Close that SaveChanges calls after it has already validated.
            if (!_cancelChanges)
            {
                if (!ValidateSettings())
                {
                    // Cancelling the event keeps the dialog open with the error panel showing, so
                    // ShowDialog does not return yet.
                    e.Cancel = true;
                }
            }
            base.OnClosing(e);
        }
        #endregion Delegates and Events

        #region Methods (9)

        // Public Methods (1) 

        internal static bool ConfigureSettings(ref RenvoliaSettings settings)
        {
            bool result = true;
            try
            {
                // The using block disposes the form, and with it the components container, once
                // the dialog is done.
                using (SettingsForm f = new SettingsForm())
                {
                    f.LOCAL_HostIpAddress = settings.HostIpAddress;
                    // A port of zero or less leaves the box empty, so validation reports the port
                    // as required until one is entered.
                    if (settings.HostPort > 0)
                    {
                        f.LOCAL_HostPort = settings.HostPort.ToString();
                    }
                    f.LOCAL_Timeout = settings.Timeout.ToString();
                    f.LOCAL_LocationId = settings.LocationId;
                    f.LOCAL_RegisterId = settings.RegisterId;
                    f.GLOBAL_DonationAsTip = settings.DonationAsTip;
                    // SubscribeEvents already ran in the constructor. This assignment therefore
                    // fires the CheckedChanged handler only when it changes the box from its
                    // designer default of checked, which enables the tip PLU and function boxes.
                    f.GLOBAL_TipAsOvertender = settings.TipAsOvertender;
                    f.GLOBAL_TipFunctionNumber = settings.TipFunctionNumber;
                    f.GLOBAL_TipPLUNumber = settings.TipPLUNumber;
                    // The stored minimum is an integer count of hundredths. Decimal division keeps
                    // the fraction, so 250 / 100 gives 2.5, shown as "2.5".
                    f.LOCAL_MinimumCreditAmout = (Convert.ToDecimal(settings.MinimumCreditAmount) / 100).ToString();

                    // A confirmed Save sets DialogResult.OK before closing. A confirmed Cancel
                    // closes without it, so the result is not OK and nothing is copied back.
                    result = (f.ShowDialog() == DialogResult.OK);
                    if (result)
                    {
                        settings.HostIpAddress = f.LOCAL_HostIpAddress;
                        // These conversions rely on ValidateSettings having already accepted the
                        // text, so port and timeout parse as integers here.
                        settings.HostPort = Convert.ToInt32(f.LOCAL_HostPort);
                        settings.Timeout = Convert.ToInt32(f.LOCAL_Timeout);
                        settings.LocationId = f.LOCAL_LocationId;
                        settings.RegisterId = f.LOCAL_RegisterId;
                        settings.DonationAsTip = f.GLOBAL_DonationAsTip;
                        settings.TipAsOvertender = f.GLOBAL_TipAsOvertender;
                        settings.TipFunctionNumber = f.GLOBAL_TipFunctionNumber;
                        settings.TipPLUNumber = f.GLOBAL_TipPLUNumber;
                        // Converts back to hundredths: "2.50" times 100 is 250.00, giving 250.
                        // Convert.ToInt32 rounds a fractional result to the nearest integer with
                        // ties going to the even one, so "1.005" becomes 100.
                        settings.MinimumCreditAmount = Convert.ToInt32(Convert.ToDecimal(f.LOCAL_MinimumCreditAmout) * 100);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a conversion error, is reported in a message box rather
                // than thrown to the caller.
                MessageBox.Show("Configure Settings" + ex.Message);
            }
            return result;
        }
        // Private Methods (8) 

        private void AssignToolTips()
        {
            toolTip.SetToolTip(checkBox_DonationAsTip, "Assign Donation amount as if it was a Tip");
            toolTip.SetToolTip(checkBox_TipAsOvercharge, "Adds the Tip amount to the Sale amount, resulting in an overtendering");
            toolTip.SetToolTip(textBox_TipPLUNumber, "PLU # to assign Tip amount to");
            toolTip.SetToolTip(textBox_TipFunctionNumber, "Function # to assign Tip amount to");
            toolTip.SetToolTip(textbox_minimumCreditAmount, "The minimum amount for a credit transaction");
        }

        private void CancelChangeSettings()
        {
            // Asks for confirmation; answering No leaves the form open with its edits intact.
            if (DialogResult.Yes == MessageBox.Show(
                String.Format("{0}?", "Abandon changes"),
                "Confirm",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question))
            {
                // The flag must be set before Close so that OnClosing skips validation.
                _cancelChanges = true;
                Close();
            }
        }

        private void SaveChanges()
        {
            // Validating here shows the errors before asking to save. A failed check leaves the
            // form open without prompting.
            if (ValidateSettings())
            {
                if (DialogResult.Yes == MessageBox.Show(
                    String.Format("{0}?", "Save changes to Renvolia configuration"),
                    "Save Changes",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question))
                {
                    // Setting DialogResult to OK is what makes ConfigureSettings copy the values
                    // back. OnClosing then validates once more before the close goes through.
                    DialogResult = DialogResult.OK;
                    Close();
                }
            }
        }

        private void SubscribeEvents()
        {
            // Buttons are wired here, not in the designer code, so the constructor must call this
            // after InitializeComponent.
            button_Cancel.Click += (sender, args) => CancelChangeSettings();
            button_Save.Click += (sender, args) => SaveChanges();

            checkBox_TipAsOvercharge.CheckedChanged += (sender, args) =>
                {
                    // If we're doing a TipAsOvercharge, we don't need to see these values
                    textBox_TipPLUNumber.Enabled = !checkBox_TipAsOvercharge.Checked;
                    // The boxes are only disabled, not cleared, so ConfigureSettings still reads
                    // and saves their text.
                    textBox_TipFunctionNumber.Enabled = !checkBox_TipAsOvercharge.Checked;
                };
        }

        private bool ValidateSettings()
        {
            bool result = true;
            // Cleared first so messages from an earlier attempt are not repeated. The text is then
            // rebuilt by appending one bullet line per failed check.
            label_Validation.Text = String.Empty;

            IPAddress buff;
            if (!IPAddress.TryParse(textBox_HostIpAddress.Text.Trim(), out buff))
            {
                // The empty test uses the untrimmed text, so a box holding only spaces gets the
                // not-valid message rather than the required one.
                if (String.IsNullOrEmpty(textBox_HostIpAddress.Text))
                {
                    label_Validation.Text += "· Host IP Address is required\r\n";
                }
                else
                {
                    label_Validation.Text += String.Format("· Host IP Address {0} is not a valid IPv4 address\r\n",
                        textBox_HostIpAddress.Text);
                }
                result = false;
            }

            int port; // valid ports are from 1024 - 65353
            // For example, "80" parses but is below 1024, so it fails; "abc" fails to parse; an
            // empty box fails to parse and gets the required message.
            if ((!Int32.TryParse(textBox_HostPort.Text.Trim(), out port)) || (port < 1024) || (port > 65353))
            {
                if (String.IsNullOrEmpty(textBox_HostPort.Text))
                {
                    label_Validation.Text += "· Host Port is required\r\n";
                }
                else
                {
                    label_Validation.Text += String.Format("· Host Port {0} is not valid (valid range is 1024-65353)\r\n",
                         textBox_HostPort.Text);
                }
                result = false;
            }

            int timeout; // valid timeouts are 30 - 600 seconds
            // Timeout is in seconds and must fall between 30 and 600 inclusive. A single message
            // covers both missing and out-of-range input.
            if ((!Int32.TryParse(textBox_Timeout.Text.Trim(), out timeout)) || (timeout < 30) || (timeout > 600))
            {
                label_Validation.Text += "· Timeout (seconds) is required (30 - 600)\r\n";
                result = false;
            }

            // Only an empty box fails here; the text is not trimmed first.
            if (String.IsNullOrEmpty(textBox_LocationId.Text))
            {
                label_Validation.Text += "· Location Id is required\r\n";
                result = false;
            }

            if (String.IsNullOrEmpty(textBox_RegisterId.Text))
            {
                label_Validation.Text += "· Register Id is required\r\n";
                result = false;
            }

            // This check does not depend on the TipAsOvercharge box, so the number is required
            // even while its text box is disabled.
            if (String.IsNullOrEmpty(textBox_TipFunctionNumber.Text))
            {
                label_Validation.Text += "· Tip Function # is required\r\n";
                result = false;
            }

            decimal minimumAmount;
            // Parsing uses the current culture's number format. Zero passes the sign check below,
            // since only values under zero are rejected.
            if (!Decimal.TryParse(textbox_minimumCreditAmount.Text, out minimumAmount))
            {
                label_Validation.Text +="· Minimum Credit amount must be a decimal value\r\n";
                result = false;
            }
            else if (minimumAmount < 0)
            {
                label_Validation.Text += "· Minimum Credit amount must be positive value\r\n";
                result = false;
            }

            // Any appended message means at least one check failed. The header is added in front,
            // and Trim removes the trailing line break.
            if (!String.IsNullOrEmpty(label_Validation.Text))
            {
                label_Validation.Text = "Please correct the following errors:\r\n\r\n" + label_Validation.Text.Trim();
                panel_Validation.Visible = true;
            }
            return result;
        }
        #endregion Methods
        #region System Generated Methods

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components is created only by InitializeComponent, and releasing it disposes the
            // tool tip.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            // Create the components container
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources =
                new System.ComponentModel.ComponentResourceManager(typeof(SettingsForm));
            this.label_Validation = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.textBox_HostIpAddress = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.textBox_Timeout = new System.Windows.Forms.TextBox();
            this.textBox_HostPort = new System.Windows.Forms.TextBox();
            this.textBox_RegisterId = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.textBox_LocationId = new System.Windows.Forms.TextBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.checkBox_DonationAsTip = new System.Windows.Forms.CheckBox();
            this.textBox_TipFunctionNumber = new System.Windows.Forms.TextBox();
            this.textBox_TipPLUNumber = new System.Windows.Forms.TextBox();
            this.checkBox_TipAsOvercharge = new System.Windows.Forms.CheckBox();
            this.label9 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.button_Cancel = new System.Windows.Forms.Button();
            this.button_Save = new System.Windows.Forms.Button();
            this.panel_Validation = new System.Windows.Forms.Panel();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.textbox_minimumCreditAmount = new System.Windows.Forms.TextBox();
            this.label_minimumCreditAmount = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.panel_Validation.SuspendLayout();
            this.SuspendLayout();
            // 
            // label_Validation
            // 
            resources.ApplyResources(this.label_Validation, "label_Validation");
            this.label_Validation.Name = "label_Validation";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.groupBox2);
            this.panel1.Controls.Add(this.groupBox1);
            this.panel1.Controls.Add(this.button_Cancel);
            this.panel1.Controls.Add(this.button_Save);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            // 
            // groupBox2
            // 
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Controls.Add(this.label1);
            this.groupBox2.Controls.Add(this.textBox_HostIpAddress);
            this.groupBox2.Controls.Add(this.label7);
            this.groupBox2.Controls.Add(this.label2);
            this.groupBox2.Controls.Add(this.textBox_Timeout);
            this.groupBox2.Controls.Add(this.textBox_HostPort);
            this.groupBox2.Controls.Add(this.textBox_RegisterId);
            this.groupBox2.Controls.Add(this.label3);
            this.groupBox2.Controls.Add(this.label4);
            this.groupBox2.Controls.Add(this.textBox_LocationId);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // textBox_HostIpAddress
            // 
            resources.ApplyResources(this.textBox_HostIpAddress, "textBox_HostIpAddress");
            this.textBox_HostIpAddress.Name = "textBox_HostIpAddress";
            // 
            // label7
            // 
            resources.ApplyResources(this.label7, "label7");
            this.label7.Name = "label7";
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // textBox_Timeout
            // 
            resources.ApplyResources(this.textBox_Timeout, "textBox_Timeout");
            this.textBox_Timeout.Name = "textBox_Timeout";
            // 
            // textBox_HostPort
            // 
            resources.ApplyResources(this.textBox_HostPort, "textBox_HostPort");
            this.textBox_HostPort.Name = "textBox_HostPort";
            // 
            // textBox_RegisterId
            // 
            resources.ApplyResources(this.textBox_RegisterId, "textBox_RegisterId");
            this.textBox_RegisterId.Name = "textBox_RegisterId";
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // textBox_LocationId
            // 
            resources.ApplyResources(this.textBox_LocationId, "textBox_LocationId");
            this.textBox_LocationId.Name = "textBox_LocationId";
            // 
            // groupBox1
            // 
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Controls.Add(this.textbox_minimumCreditAmount);
            this.groupBox1.Controls.Add(this.label_minimumCreditAmount);
            this.groupBox1.Controls.Add(this.checkBox_DonationAsTip);
            this.groupBox1.Controls.Add(this.textBox_TipFunctionNumber);
            this.groupBox1.Controls.Add(this.textBox_TipPLUNumber);
            this.groupBox1.Controls.Add(this.checkBox_TipAsOvercharge);
            this.groupBox1.Controls.Add(this.label9);
            this.groupBox1.Controls.Add(this.label8);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // checkBox_DonationAsTip
            // 
            resources.ApplyResources(this.checkBox_DonationAsTip, "checkBox_DonationAsTip");
            this.checkBox_DonationAsTip.Checked = true;
            this.checkBox_DonationAsTip.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox_DonationAsTip.Name = "checkBox_DonationAsTip";
            this.checkBox_DonationAsTip.UseVisualStyleBackColor = true;
            // 
            // textBox_TipFunctionNumber
            // 
            resources.ApplyResources(this.textBox_TipFunctionNumber, "textBox_TipFunctionNumber");
            this.textBox_TipFunctionNumber.Name = "textBox_TipFunctionNumber";
            // 
            // textBox_TipPLUNumber
            // 
            resources.ApplyResources(this.textBox_TipPLUNumber, "textBox_TipPLUNumber");
            this.textBox_TipPLUNumber.Name = "textBox_TipPLUNumber";
            // 
            // checkBox_TipAsOvercharge
            // 
            resources.ApplyResources(this.checkBox_TipAsOvercharge, "checkBox_TipAsOvercharge");
            this.checkBox_TipAsOvercharge.Checked = true;
            this.checkBox_TipAsOvercharge.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox_TipAsOvercharge.Name = "checkBox_TipAsOvercharge";
            this.checkBox_TipAsOvercharge.UseVisualStyleBackColor = true;
            // 
            // label9
            // 
            resources.ApplyResources(this.label9, "label9");
            this.label9.Name = "label9";
            // 
            // label8
            // 
            resources.ApplyResources(this.label8, "label8");
            this.label8.Name = "label8";
            // 
            // label5
            // 
            resources.ApplyResources(this.label5, "label5");
            this.label5.Name = "label5";
            // 
            // label6
            // 
            resources.ApplyResources(this.label6, "label6");
            this.label6.Name = "label6";
            // 
            // button_Cancel
            // 
            resources.ApplyResources(this.button_Cancel, "button_Cancel");
            this.button_Cancel.Name = "button_Cancel";
            this.button_Cancel.UseVisualStyleBackColor = true;
            // 
            // button_Save
            // 
            resources.ApplyResources(this.button_Save, "button_Save");
            this.button_Save.Name = "button_Save";
            this.button_Save.UseVisualStyleBackColor = true;
            // 
            // panel_Validation
            // 
            resources.ApplyResources(this.panel_Validation, "panel_Validation");
            this.panel_Validation.Controls.Add(this.label_Validation);
            this.panel_Validation.Name = "panel_Validation";
            // 
            // textbox_minimumCreditAmount
            // 
            resources.ApplyResources(this.textbox_minimumCreditAmount, "textbox_minimumCreditAmount");
            this.textbox_minimumCreditAmount.Name = "textbox_minimumCreditAmount";
            // 
            // label_minimumCreditAmount
            // 
            resources.ApplyResources(this.label_minimumCreditAmount, "label_minimumCreditAmount");
            this.label_minimumCreditAmount.Name = "label_minimumCreditAmount";
            // 
            // SettingsForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ControlBox = false;
            this.Controls.Add(this.panel_Validation);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SettingsForm";
            this.TopMost = true;
            this.panel1.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.panel_Validation.ResumeLayout(false);
            this.panel_Validation.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
        #endregion
}
