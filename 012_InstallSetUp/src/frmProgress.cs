/*
 * Shows a small tool window with a title, a step message and a progress bar. A 100 ms timer moves
 * the bar forward one unit per tick and restarts it at the maximum, so the bar loops whatever the
 * actual work. Disposing the form unhooks the tick handler.
 */
using System;
using System.Resources;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Timers;

namespace InstallSetUp
{
    public class frmProgress : System.Windows.Forms.Form
    {
        System.Timers.Timer tmrProgressUpdate;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ProgressBar progressBar1;
        internal System.Windows.Forms.Label lbl_msg_title;
        internal System.Windows.Forms.Label lbl_step;

        public frmProgress()
        {
            InitializeComponent();

            // The form's setup code sets Marquee style; switching to Continuous makes the
            // Increment calls in the tick handler show as a filling bar.
            progressBar1.Style = ProgressBarStyle.Continuous;

            tmrProgressUpdate = new System.Timers.Timer(100);
            tmrProgressUpdate.Elapsed += new ElapsedEventHandler(tmrProgressUpdate_Elapsed);
            // Makes Elapsed run on the form's UI thread, so the handler can update the progress
            // bar directly.
            tmrProgressUpdate.SynchronizingObject = this;
            tmrProgressUpdate.Start();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                if (tmrProgressUpdate != null)
                {
                    tmrProgressUpdate.Elapsed -= new ElapsedEventHandler(tmrProgressUpdate_Elapsed);
                }
            }
            base.Dispose(disposing);
        }

        private void tmrProgressUpdate_Elapsed(Object sender, ElapsedEventArgs e)
        {
            // With the default range of 0 to 100, the value wraps from 100 to 0 and then steps to
            // 1, giving a full sweep about every ten seconds.
            if (progressBar1.Value == progressBar1.Maximum)
            {
                progressBar1.Value = 0;
            }
            progressBar1.Increment(1);
            progressBar1.Update();
        }

        private void InitializeComponent()
        {
            this.lbl_msg_title = new System.Windows.Forms.Label();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.lbl_step = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lbl_msg_title
            // 
            this.lbl_msg_title.BackColor = System.Drawing.SystemColors.Window;
            this.lbl_msg_title.Dock = System.Windows.Forms.DockStyle.Top;
            this.lbl_msg_title.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Underline))), System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbl_msg_title.ForeColor = System.Drawing.Color.SteelBlue;
            this.lbl_msg_title.Location = new System.Drawing.Point(0, 0);
            this.lbl_msg_title.Name = "lbl_msg_title";
            this.lbl_msg_title.Size = new System.Drawing.Size(393, 28);
            this.lbl_msg_title.TabIndex = 0;
            this.lbl_msg_title.Text = "Renvolia Online Payment Services";
            this.lbl_msg_title.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // progressBar1
            // 
            this.progressBar1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.progressBar1.Location = new System.Drawing.Point(0, 61);
            this.progressBar1.MarqueeAnimationSpeed = 200;
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(393, 18);
            this.progressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.progressBar1.TabIndex = 1;
            // 
            // lbl_step
            // 
            this.lbl_step.Dock = System.Windows.Forms.DockStyle.Top;
            this.lbl_step.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lbl_step.Location = new System.Drawing.Point(0, 28);
            this.lbl_step.Name = "lbl_step";
            this.lbl_step.Size = new System.Drawing.Size(393, 32);
            this.lbl_step.TabIndex = 2;
            this.lbl_step.Text = "Installing ...";
            this.lbl_step.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // frmProgress
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(393, 79);
            this.ControlBox = false;
            this.Controls.Add(this.lbl_step);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.lbl_msg_title);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "frmProgress";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
        }
    }
}
