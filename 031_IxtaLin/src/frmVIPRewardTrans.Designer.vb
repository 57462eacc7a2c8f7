<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVIPRewardTrans
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            keypad.Close()
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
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
        Me.lbl_msg = New System.Windows.Forms.Label()
        Me.cmd_cancel = New System.Windows.Forms.Button()
        Me.cmd_ok = New System.Windows.Forms.Button()
        Me.txt_card_no = New System.Windows.Forms.TextBox()
        Me.lbl_card_no = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbl_msg
        '
        Me.lbl_msg.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_msg.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_msg.Location = New System.Drawing.Point(0, 0)
        Me.lbl_msg.Name = "lbl_msg"
        Me.lbl_msg.Size = New System.Drawing.Size(308, 56)
        Me.lbl_msg.TabIndex = 15
        Me.lbl_msg.Text = "Enter PRE-TAX Sale amount"
        Me.lbl_msg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_cancel.CausesValidation = False
        Me.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_cancel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_cancel.Location = New System.Drawing.Point(160, 152)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(84, 32)
        Me.cmd_cancel.TabIndex = 14
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_ok.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_ok.Location = New System.Drawing.Point(72, 152)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(85, 32)
        Me.cmd_ok.TabIndex = 13
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'txt_card_no
        '
        Me.txt_card_no.Location = New System.Drawing.Point(127, 83)
        Me.txt_card_no.MaxLength = 0
        Me.txt_card_no.Name = "txt_card_no"
        Me.txt_card_no.Size = New System.Drawing.Size(117, 20)
        Me.txt_card_no.TabIndex = 10
        '
        'lbl_card_no
        '
        Me.lbl_card_no.Location = New System.Drawing.Point(61, 82)
        Me.lbl_card_no.Name = "lbl_card_no"
        Me.lbl_card_no.Size = New System.Drawing.Size(60, 20)
        Me.lbl_card_no.TabIndex = 9
        Me.lbl_card_no.Text = "Amount"
        Me.lbl_card_no.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmVIPRewardTrans
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(308, 196)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbl_msg)
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.cmd_ok)
        Me.Controls.Add(Me.txt_card_no)
        Me.Controls.Add(Me.lbl_card_no)
        Me.Name = "frmVIPRewardTrans"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VIP Rewards"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_msg As System.Windows.Forms.Label
    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents txt_card_no As System.Windows.Forms.TextBox
    Friend WithEvents lbl_card_no As System.Windows.Forms.Label
End Class
