namespace InstallSetUp
{
    partial class frmInstallMain
    {
        private System.ComponentModel.IContainer components = null;

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmInstallMain));
            this.frp_button = new System.Windows.Forms.GroupBox();
            this.cmd_cancel = new System.Windows.Forms.Button();
            this.cmd_next = new System.Windows.Forms.Button();
            this.cmd_back = new System.Windows.Forms.Button();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.lbl_summary = new System.Windows.Forms.Label();
            this.lbl_step = new System.Windows.Forms.Label();
            this.grp_inst_option = new System.Windows.Forms.GroupBox();
            this.cboClientList = new System.Windows.Forms.ComboBox();
            this.lbl_trgt_path = new System.Windows.Forms.Label();
            this.button_SetInstallPathToDefault = new System.Windows.Forms.Button();
            this.cmd_chng_dir = new System.Windows.Forms.Button();
            this.opt_exp = new System.Windows.Forms.RadioButton();
            this.opt_std = new System.Windows.Forms.RadioButton();
            this.fld_brower = new System.Windows.Forms.FolderBrowserDialog();
            this.frp_button.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.grp_inst_option.SuspendLayout();
            this.SuspendLayout();
            // 
            // frp_button
            // 
            this.frp_button.BackColor = System.Drawing.Color.AliceBlue;
            this.frp_button.Controls.Add(this.cmd_cancel);
            this.frp_button.Controls.Add(this.cmd_next);
            this.frp_button.Controls.Add(this.cmd_back);
            this.frp_button.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.frp_button.Location = new System.Drawing.Point(0, 266);
            this.frp_button.Name = "frp_button";
            this.frp_button.Size = new System.Drawing.Size(548, 58);
            this.frp_button.TabIndex = 1;
            this.frp_button.TabStop = false;
            // 
            // cmd_cancel
            // 
            this.cmd_cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmd_cancel.BackColor = System.Drawing.Color.Transparent;
            this.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmd_cancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cmd_cancel.Location = new System.Drawing.Point(429, 15);
            this.cmd_cancel.Name = "cmd_cancel";
            this.cmd_cancel.Size = new System.Drawing.Size(108, 31);
            this.cmd_cancel.TabIndex = 2;
            this.cmd_cancel.Text = "Cancel";
            this.cmd_cancel.UseVisualStyleBackColor = false;
            this.cmd_cancel.Click += new System.EventHandler(this.cmd_cancel_Click);
            // 
            // cmd_next
            // 
            this.cmd_next.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmd_next.BackColor = System.Drawing.Color.Transparent;
            this.cmd_next.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cmd_next.Location = new System.Drawing.Point(317, 15);
            this.cmd_next.Name = "cmd_next";
            this.cmd_next.Size = new System.Drawing.Size(108, 31);
            this.cmd_next.TabIndex = 1;
            this.cmd_next.Text = "Next >>";
            this.cmd_next.UseVisualStyleBackColor = false;
            this.cmd_next.Click += new System.EventHandler(this.cmd_next_Click);
            // 
            // cmd_back
            // 
            this.cmd_back.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmd_back.BackColor = System.Drawing.Color.Transparent;
            this.cmd_back.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cmd_back.Location = new System.Drawing.Point(205, 15);
            this.cmd_back.Name = "cmd_back";
            this.cmd_back.Size = new System.Drawing.Size(108, 31);
            this.cmd_back.TabIndex = 0;
            this.cmd_back.Text = "<< Previous";
            this.cmd_back.UseVisualStyleBackColor = false;
            this.cmd_back.Click += new System.EventHandler(this.cmd_back_Click);
            // 
            // splitContainer1
            // 
            this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.splitContainer1.Location = new System.Drawing.Point(0, 4);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.pictureBox1);
            this.splitContainer1.Panel1.Enabled = false;
            this.splitContainer1.Panel1MinSize = 155;
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.lbl_summary);
            this.splitContainer1.Panel2.Controls.Add(this.lbl_step);
            this.splitContainer1.Panel2.Controls.Add(this.grp_inst_option);
            this.splitContainer1.Size = new System.Drawing.Size(548, 260);
            this.splitContainer1.SplitterDistance = 155;
            this.splitContainer1.SplitterWidth = 1;
            this.splitContainer1.TabIndex = 11;
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackColor = System.Drawing.Color.Black;
            this.pictureBox1.Dock = System.Windows.Forms.DockStyle.Top;
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(0, 0);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(155, 264);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 4;
            this.pictureBox1.TabStop = false;
            // 
            // lbl_summary
            // 
            this.lbl_summary.Location = new System.Drawing.Point(4, 224);
            this.lbl_summary.Name = "lbl_summary";
            this.lbl_summary.Size = new System.Drawing.Size(384, 32);
            this.lbl_summary.TabIndex = 6;
            this.lbl_summary.Visible = false;
            // 
            // lbl_step
            // 
            this.lbl_step.BackColor = System.Drawing.SystemColors.Window;
            this.lbl_step.Dock = System.Windows.Forms.DockStyle.Top;
            this.lbl_step.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_step.Location = new System.Drawing.Point(0, 0);
            this.lbl_step.Name = "lbl_step";
            this.lbl_step.Size = new System.Drawing.Size(392, 70);
            this.lbl_step.TabIndex = 11;
            this.lbl_step.Text = "Please choose database type";
            this.lbl_step.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // grp_inst_option
            // 
            this.grp_inst_option.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.grp_inst_option.Controls.Add(this.cboClientList);
            this.grp_inst_option.Controls.Add(this.lbl_trgt_path);
            this.grp_inst_option.Controls.Add(this.button_SetInstallPathToDefault);
            this.grp_inst_option.Controls.Add(this.cmd_chng_dir);
            this.grp_inst_option.Controls.Add(this.opt_exp);
            this.grp_inst_option.Controls.Add(this.opt_std);
            this.grp_inst_option.Location = new System.Drawing.Point(0, 72);
            this.grp_inst_option.Name = "grp_inst_option";
            this.grp_inst_option.Size = new System.Drawing.Size(409, 152);
            this.grp_inst_option.TabIndex = 13;
            this.grp_inst_option.TabStop = false;
            this.grp_inst_option.Visible = false;
            // 
            // cboClientList
            // 
            this.cboClientList.BackColor = System.Drawing.SystemColors.Window;
            this.cboClientList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboClientList.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cboClientList.FormattingEnabled = true;
            this.cboClientList.Location = new System.Drawing.Point(12, 20);
            this.cboClientList.Name = "cboClientList";
            this.cboClientList.Size = new System.Drawing.Size(252, 24);
            this.cboClientList.TabIndex = 6;
            this.cboClientList.Visible = false;
            // 
            // lbl_trgt_path
            // 
            this.lbl_trgt_path.Location = new System.Drawing.Point(8, 24);
            this.lbl_trgt_path.Name = "lbl_trgt_path";
            this.lbl_trgt_path.Size = new System.Drawing.Size(264, 20);
            this.lbl_trgt_path.TabIndex = 5;
            this.lbl_trgt_path.Visible = false;
            // 
            // button_SetInstallPathToDefault
            // 
            this.button_SetInstallPathToDefault.BackColor = System.Drawing.SystemColors.Control;
            this.button_SetInstallPathToDefault.Location = new System.Drawing.Point(304, 44);
            this.button_SetInstallPathToDefault.Name = "button_SetInstallPathToDefault";
            this.button_SetInstallPathToDefault.Size = new System.Drawing.Size(72, 23);
            this.button_SetInstallPathToDefault.TabIndex = 4;
            this.button_SetInstallPathToDefault.TabStop = false;
            this.button_SetInstallPathToDefault.Text = "Default";
            this.button_SetInstallPathToDefault.UseVisualStyleBackColor = false;
            this.button_SetInstallPathToDefault.Visible = false;
            // 
            // cmd_chng_dir
            // 
            this.cmd_chng_dir.BackColor = System.Drawing.SystemColors.Control;
            this.cmd_chng_dir.Location = new System.Drawing.Point(304, 20);
            this.cmd_chng_dir.Name = "cmd_chng_dir";
            this.cmd_chng_dir.Size = new System.Drawing.Size(72, 23);
            this.cmd_chng_dir.TabIndex = 4;
            this.cmd_chng_dir.TabStop = false;
            this.cmd_chng_dir.Text = "Change";
            this.cmd_chng_dir.UseVisualStyleBackColor = false;
            this.cmd_chng_dir.Visible = false;
            this.cmd_chng_dir.Click += new System.EventHandler(this.cmd_chng_dir_Click);
            // 
            // opt_exp
            // 
            this.opt_exp.AutoSize = true;
            this.opt_exp.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.opt_exp.Location = new System.Drawing.Point(8, 48);
            this.opt_exp.Name = "opt_exp";
            this.opt_exp.Size = new System.Drawing.Size(152, 24);
            this.opt_exp.TabIndex = 2;
            this.opt_exp.Text = "Express Edition";
            this.opt_exp.UseVisualStyleBackColor = true;
            this.opt_exp.Visible = false;
            // 
            // opt_std
            // 
            this.opt_std.AutoSize = true;
            this.opt_std.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.opt_std.Location = new System.Drawing.Point(8, 20);
            this.opt_std.Name = "opt_std";
            this.opt_std.Size = new System.Drawing.Size(101, 24);
            this.opt_std.TabIndex = 1;
            this.opt_std.Text = "Standard";
            this.opt_std.UseVisualStyleBackColor = true;
            this.opt_std.Visible = false;
            // 
            // frmInstallMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoValidate = System.Windows.Forms.AutoValidate.Disable;
            this.BackColor = System.Drawing.SystemColors.GradientActiveCaption;
            this.ClientSize = new System.Drawing.Size(548, 324);
            this.ControlBox = false;
            this.Controls.Add(this.frp_button);
            this.Controls.Add(this.splitContainer1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmInstallMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Renvolia Online Payment Service - Installation";
            this.Shown += new System.EventHandler(this.frmInstallMain_Shown);
            this.frp_button.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.grp_inst_option.ResumeLayout(false);
            this.grp_inst_option.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.GroupBox frp_button;
        private System.Windows.Forms.SplitContainer splitContainer1;
        internal System.Windows.Forms.Label lbl_step;
        internal System.Windows.Forms.GroupBox grp_inst_option;
        internal System.Windows.Forms.Button cmd_cancel;
        internal System.Windows.Forms.RadioButton opt_exp;
        internal System.Windows.Forms.RadioButton opt_std;
        internal System.Windows.Forms.Button cmd_next;
        internal System.Windows.Forms.Button cmd_back;
        internal System.Windows.Forms.Label lbl_trgt_path;
        internal System.Windows.Forms.Button cmd_chng_dir;
        private System.Windows.Forms.FolderBrowserDialog fld_brower;
        internal System.Windows.Forms.Label lbl_summary;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.ComboBox cboClientList;
        internal System.Windows.Forms.Button button_SetInstallPathToDefault;
    }
}
