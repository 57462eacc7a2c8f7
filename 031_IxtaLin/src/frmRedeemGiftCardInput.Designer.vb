<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRedeemGiftCardInput
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                'Do not release timer if it was not created
                Try
                    If Not IsNothing(tmrProgressUpdate) Then
                        tmrProgressUpdate.Stop()
                        tmrProgressUpdate.Dispose()
                    End If
                Catch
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
        Me.textBox_CardNumber = New System.Windows.Forms.TextBox
        Me.lbl_msg = New System.Windows.Forms.Label
        Me.textBox_Amount = New System.Windows.Forms.TextBox
        Me.lbl_exp_dt = New System.Windows.Forms.Label
        Me.button_Validate = New System.Windows.Forms.Button
        Me.cmd_ok = New System.Windows.Forms.Button
        Me.cmd_cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lbl_card_no
        '
        Me.lbl_card_no.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lbl_card_no.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_card_no.Location = New System.Drawing.Point(40, 64)
        Me.lbl_card_no.Name = "lbl_card_no"
        Me.lbl_card_no.Size = New System.Drawing.Size(60, 20)
        Me.lbl_card_no.TabIndex = 1
        Me.lbl_card_no.Text = "Card #"
        Me.lbl_card_no.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'textBox_CardNumber
        '
        Me.textBox_CardNumber.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.textBox_CardNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.textBox_CardNumber.Location = New System.Drawing.Point(104, 64)
        Me.textBox_CardNumber.MaxLength = 0
        Me.textBox_CardNumber.Name = "textBox_CardNumber"
        Me.textBox_CardNumber.Size = New System.Drawing.Size(216, 23)
        Me.textBox_CardNumber.TabIndex = 2
        '
        'lbl_msg
        '
        Me.lbl_msg.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_msg.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_msg.Location = New System.Drawing.Point(0, 0)
        Me.lbl_msg.Name = "lbl_msg"
        Me.lbl_msg.Padding = New System.Windows.Forms.Padding(16, 0, 16, 0)
        Me.lbl_msg.Size = New System.Drawing.Size(380, 56)
        Me.lbl_msg.TabIndex = 0
        Me.lbl_msg.Text = "Please enter Card number"
        Me.lbl_msg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'textBox_Amount
        '
        Me.textBox_Amount.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.textBox_Amount.Enabled = False
        Me.textBox_Amount.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.textBox_Amount.Location = New System.Drawing.Point(104, 93)
        Me.textBox_Amount.Name = "textBox_Amount"
        Me.textBox_Amount.Size = New System.Drawing.Size(80, 23)
        Me.textBox_Amount.TabIndex = 9
        Me.textBox_Amount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_exp_dt
        '
        Me.lbl_exp_dt.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lbl_exp_dt.Enabled = False
        Me.lbl_exp_dt.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_exp_dt.Location = New System.Drawing.Point(40, 93)
        Me.lbl_exp_dt.Name = "lbl_exp_dt"
        Me.lbl_exp_dt.Size = New System.Drawing.Size(60, 20)
        Me.lbl_exp_dt.TabIndex = 8
        Me.lbl_exp_dt.Text = "Amount"
        Me.lbl_exp_dt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'button_Validate
        '
        Me.button_Validate.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.button_Validate.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_Validate.Location = New System.Drawing.Point(103, 130)
        Me.button_Validate.Name = "button_Validate"
        Me.button_Validate.Size = New System.Drawing.Size(85, 32)
        Me.button_Validate.TabIndex = 10
        Me.button_Validate.Text = "Validate"
        Me.button_Validate.UseVisualStyleBackColor = True
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmd_ok.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_ok.Location = New System.Drawing.Point(102, 130)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(85, 32)
        Me.cmd_ok.TabIndex = 11
        Me.cmd_ok.Text = "Redeem"
        Me.cmd_ok.UseVisualStyleBackColor = True
        Me.cmd_ok.Visible = False
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmd_cancel.CausesValidation = False
        Me.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_cancel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_cancel.Location = New System.Drawing.Point(190, 130)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(84, 32)
        Me.cmd_cancel.TabIndex = 12
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        '
        'frmRedeemGiftCardInput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(380, 174)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.textBox_Amount)
        Me.Controls.Add(Me.lbl_exp_dt)
        Me.Controls.Add(Me.lbl_msg)
        Me.Controls.Add(Me.textBox_CardNumber)
        Me.Controls.Add(Me.lbl_card_no)
        Me.Controls.Add(Me.button_Validate)
        Me.Controls.Add(Me.cmd_ok)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmRedeemGiftCardInput"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " "
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_card_no As System.Windows.Forms.Label
    Friend WithEvents textBox_CardNumber As System.Windows.Forms.TextBox
    Friend WithEvents lbl_msg As System.Windows.Forms.Label
    Friend WithEvents textBox_Amount As System.Windows.Forms.TextBox
    Friend WithEvents lbl_exp_dt As System.Windows.Forms.Label
    Friend WithEvents button_Validate As System.Windows.Forms.Button
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
End Class
