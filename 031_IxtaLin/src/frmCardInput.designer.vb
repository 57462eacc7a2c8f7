<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCardInput
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            keypad.Close()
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
        Me.lbl_card_no = New System.Windows.Forms.Label
        Me.txt_card_no = New System.Windows.Forms.TextBox
        Me.lbl_exp_dt = New System.Windows.Forms.Label
        Me.msk_exp_dt = New System.Windows.Forms.MaskedTextBox
        Me.cmd_ok = New System.Windows.Forms.Button
        Me.cmd_cancel = New System.Windows.Forms.Button
        Me.lbl_msg = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lbl_card_no
        '
        Me.lbl_card_no.Location = New System.Drawing.Point(4, 64)
        Me.lbl_card_no.Name = "lbl_card_no"
        Me.lbl_card_no.Size = New System.Drawing.Size(60, 20)
        Me.lbl_card_no.TabIndex = 0
        Me.lbl_card_no.Text = "Card#"
        Me.lbl_card_no.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_card_no
        '
        Me.txt_card_no.Location = New System.Drawing.Point(68, 64)
        Me.txt_card_no.MaxLength = 0
        Me.txt_card_no.Name = "txt_card_no"
        Me.txt_card_no.Size = New System.Drawing.Size(216, 20)
        Me.txt_card_no.TabIndex = 1
        '
        'lbl_exp_dt
        '
        Me.lbl_exp_dt.Location = New System.Drawing.Point(4, 88)
        Me.lbl_exp_dt.Name = "lbl_exp_dt"
        Me.lbl_exp_dt.Size = New System.Drawing.Size(60, 20)
        Me.lbl_exp_dt.TabIndex = 2
        Me.lbl_exp_dt.Text = "Exp. Date"
        Me.lbl_exp_dt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbl_exp_dt.Visible = False
        '
        'msk_exp_dt
        '
        Me.msk_exp_dt.Location = New System.Drawing.Point(68, 88)
        Me.msk_exp_dt.Mask = "0000"
        Me.msk_exp_dt.Name = "msk_exp_dt"
        Me.msk_exp_dt.Size = New System.Drawing.Size(44, 20)
        Me.msk_exp_dt.TabIndex = 4
        Me.msk_exp_dt.Visible = False
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_ok.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_ok.Location = New System.Drawing.Point(72, 128)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(85, 32)
        Me.cmd_ok.TabIndex = 5
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_cancel.CausesValidation = False
        Me.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_cancel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_cancel.Location = New System.Drawing.Point(160, 128)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(84, 32)
        Me.cmd_cancel.TabIndex = 6
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        '
        'lbl_msg
        '
        Me.lbl_msg.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_msg.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_msg.Location = New System.Drawing.Point(0, 0)
        Me.lbl_msg.Name = "lbl_msg"
        Me.lbl_msg.Size = New System.Drawing.Size(308, 56)
        Me.lbl_msg.TabIndex = 7
        Me.lbl_msg.Text = "Please swipe card into the reader or input credit card number"
        Me.lbl_msg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(116, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "(MMYY)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label1.Visible = False
        '
        'frmCardInput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmd_cancel
        Me.ClientSize = New System.Drawing.Size(308, 165)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbl_msg)
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.cmd_ok)
        Me.Controls.Add(Me.msk_exp_dt)
        Me.Controls.Add(Me.lbl_exp_dt)
        Me.Controls.Add(Me.txt_card_no)
        Me.Controls.Add(Me.lbl_card_no)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCardInput"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " "
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_card_no As System.Windows.Forms.Label
    Friend WithEvents txt_card_no As System.Windows.Forms.TextBox
    Friend WithEvents lbl_exp_dt As System.Windows.Forms.Label
    Friend WithEvents msk_exp_dt As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
    Friend WithEvents lbl_msg As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
