<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                Try
                    If Not IsNothing(tmrProgressUpdate) Then
                        tmrProgressUpdate.Stop()
                        tmrProgressUpdate.Dispose()
                    End If
                Catch ex As Exception

                End Try
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.lbl_prog_label = New System.Windows.Forms.Label
        Me.lbl_prog_label2 = New System.Windows.Forms.Label
        Me.txt_misc_input = New System.Windows.Forms.TextBox
        Me.cmd_cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.SystemColors.Control
        Me.ProgressBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ProgressBar1.Location = New System.Drawing.Point(0, 60)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(454, 24)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 0
        '
        'lbl_prog_label
        '
        Me.lbl_prog_label.BackColor = System.Drawing.SystemColors.Control
        Me.lbl_prog_label.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl_prog_label.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_prog_label.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_prog_label.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lbl_prog_label.Location = New System.Drawing.Point(0, 0)
        Me.lbl_prog_label.MinimumSize = New System.Drawing.Size(454, 42)
        Me.lbl_prog_label.Name = "lbl_prog_label"
        Me.lbl_prog_label.Size = New System.Drawing.Size(454, 52)
        Me.lbl_prog_label.TabIndex = 1
        Me.lbl_prog_label.Text = "Processing debit/credit purchase. Please use PinPad"
        Me.lbl_prog_label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_prog_label2
        '
        Me.lbl_prog_label2.AutoSize = True
        Me.lbl_prog_label2.BackColor = System.Drawing.Color.LightBlue
        Me.lbl_prog_label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl_prog_label2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lbl_prog_label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_prog_label2.ForeColor = System.Drawing.Color.Black
        Me.lbl_prog_label2.Location = New System.Drawing.Point(0, 23)
        Me.lbl_prog_label2.MinimumSize = New System.Drawing.Size(454, 2)
        Me.lbl_prog_label2.Name = "lbl_prog_label2"
        Me.lbl_prog_label2.Padding = New System.Windows.Forms.Padding(0, 10, 0, 10)
        Me.lbl_prog_label2.Size = New System.Drawing.Size(454, 37)
        Me.lbl_prog_label2.TabIndex = 2
        Me.lbl_prog_label2.Visible = False
        '
        'txt_misc_input
        '
        Me.txt_misc_input.BackColor = System.Drawing.SystemColors.Control
        Me.txt_misc_input.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txt_misc_input.Location = New System.Drawing.Point(4, 28)
        Me.txt_misc_input.Name = "txt_misc_input"
        Me.txt_misc_input.Size = New System.Drawing.Size(1, 13)
        Me.txt_misc_input.TabIndex = 4
        Me.txt_misc_input.Visible = False
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd_cancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_cancel.ForeColor = System.Drawing.Color.Red
        Me.cmd_cancel.Location = New System.Drawing.Point(0, -9)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(454, 32)
        Me.cmd_cancel.TabIndex = 3
        Me.cmd_cancel.TabStop = False
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        Me.cmd_cancel.Visible = False
        '
        'frmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(454, 84)
        Me.Controls.Add(Me.txt_misc_input)
        Me.Controls.Add(Me.lbl_prog_label)
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.lbl_prog_label2)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmProgress"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lbl_prog_label As System.Windows.Forms.Label
    Friend WithEvents lbl_prog_label2 As System.Windows.Forms.Label
    Friend WithEvents txt_misc_input As System.Windows.Forms.TextBox
    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
End Class
