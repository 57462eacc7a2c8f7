<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransAmt
    Inherits System.Windows.Forms.Form

    ''' <summary>Overide so that I can get rid of my keypads</summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            keypad.Close()
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmd_cancel = New System.Windows.Forms.Button
        Me.cmd_ok = New System.Windows.Forms.Button
        Me.lbl_current_bal = New System.Windows.Forms.Label
        Me.txt_current_bal = New System.Windows.Forms.TextBox
        Me.txt_sale_amt = New System.Windows.Forms.TextBox
        Me.lbl_sale_amt = New System.Windows.Forms.Label
        Me.txt_cshbck_amt = New System.Windows.Forms.TextBox
        Me.lbl_cshbck_amt = New System.Windows.Forms.Label
        Me.txt_total_trans_amt = New System.Windows.Forms.TextBox
        Me.lbl_total_trans_amt = New System.Windows.Forms.Label
        Me.lbl_crd_exp_dt = New System.Windows.Forms.Label
        Me.lbl_exp_dt_val = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmd_cancel.CausesValidation = False
        Me.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_cancel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_cancel.Location = New System.Drawing.Point(150, 176)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(84, 32)
        Me.cmd_cancel.TabIndex = 11
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmd_ok.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_ok.Location = New System.Drawing.Point(62, 176)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(85, 32)
        Me.cmd_ok.TabIndex = 10
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'lbl_current_bal
        '
        Me.lbl_current_bal.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_current_bal.Location = New System.Drawing.Point(4, 36)
        Me.lbl_current_bal.Name = "lbl_current_bal"
        Me.lbl_current_bal.Size = New System.Drawing.Size(179, 24)
        Me.lbl_current_bal.TabIndex = 2
        Me.lbl_current_bal.Text = "Current Balance"
        Me.lbl_current_bal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_current_bal
        '
        Me.txt_current_bal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_current_bal.Enabled = False
        Me.txt_current_bal.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_current_bal.Location = New System.Drawing.Point(189, 36)
        Me.txt_current_bal.Name = "txt_current_bal"
        Me.txt_current_bal.Size = New System.Drawing.Size(101, 26)
        Me.txt_current_bal.TabIndex = 3
        Me.txt_current_bal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txt_sale_amt
        '
        Me.txt_sale_amt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_sale_amt.Enabled = False
        Me.txt_sale_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_sale_amt.Location = New System.Drawing.Point(189, 68)
        Me.txt_sale_amt.Name = "txt_sale_amt"
        Me.txt_sale_amt.Size = New System.Drawing.Size(101, 26)
        Me.txt_sale_amt.TabIndex = 5
        Me.txt_sale_amt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_sale_amt
        '
        Me.lbl_sale_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_sale_amt.Location = New System.Drawing.Point(4, 68)
        Me.lbl_sale_amt.Name = "lbl_sale_amt"
        Me.lbl_sale_amt.Size = New System.Drawing.Size(179, 24)
        Me.lbl_sale_amt.TabIndex = 4
        Me.lbl_sale_amt.Text = "POS Amount"
        Me.lbl_sale_amt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_cshbck_amt
        '
        Me.txt_cshbck_amt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_cshbck_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_cshbck_amt.Location = New System.Drawing.Point(189, 99)
        Me.txt_cshbck_amt.Name = "txt_cshbck_amt"
        Me.txt_cshbck_amt.Size = New System.Drawing.Size(101, 26)
        Me.txt_cshbck_amt.TabIndex = 7
        Me.txt_cshbck_amt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_cshbck_amt
        '
        Me.lbl_cshbck_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_cshbck_amt.Location = New System.Drawing.Point(4, 99)
        Me.lbl_cshbck_amt.Name = "lbl_cshbck_amt"
        Me.lbl_cshbck_amt.Size = New System.Drawing.Size(179, 24)
        Me.lbl_cshbck_amt.TabIndex = 6
        Me.lbl_cshbck_amt.Text = "Cash Back"
        Me.lbl_cshbck_amt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_total_trans_amt
        '
        Me.txt_total_trans_amt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_total_trans_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_total_trans_amt.Location = New System.Drawing.Point(189, 131)
        Me.txt_total_trans_amt.Name = "txt_total_trans_amt"
        Me.txt_total_trans_amt.Size = New System.Drawing.Size(101, 26)
        Me.txt_total_trans_amt.TabIndex = 9
        Me.txt_total_trans_amt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_total_trans_amt
        '
        Me.lbl_total_trans_amt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_total_trans_amt.Location = New System.Drawing.Point(4, 131)
        Me.lbl_total_trans_amt.Name = "lbl_total_trans_amt"
        Me.lbl_total_trans_amt.Size = New System.Drawing.Size(179, 24)
        Me.lbl_total_trans_amt.TabIndex = 8
        Me.lbl_total_trans_amt.Text = "Trans. Amount"
        Me.lbl_total_trans_amt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_crd_exp_dt
        '
        Me.lbl_crd_exp_dt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_crd_exp_dt.Location = New System.Drawing.Point(4, 7)
        Me.lbl_crd_exp_dt.Name = "lbl_crd_exp_dt"
        Me.lbl_crd_exp_dt.Size = New System.Drawing.Size(179, 24)
        Me.lbl_crd_exp_dt.TabIndex = 0
        Me.lbl_crd_exp_dt.Text = "Expiry Date"
        Me.lbl_crd_exp_dt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_exp_dt_val
        '
        Me.lbl_exp_dt_val.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_exp_dt_val.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_exp_dt_val.Location = New System.Drawing.Point(189, 8)
        Me.lbl_exp_dt_val.Name = "lbl_exp_dt_val"
        Me.lbl_exp_dt_val.Size = New System.Drawing.Size(101, 24)
        Me.lbl_exp_dt_val.TabIndex = 1
        Me.lbl_exp_dt_val.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmTransAmt
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(302, 214)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbl_exp_dt_val)
        Me.Controls.Add(Me.lbl_crd_exp_dt)
        Me.Controls.Add(Me.txt_total_trans_amt)
        Me.Controls.Add(Me.lbl_total_trans_amt)
        Me.Controls.Add(Me.txt_cshbck_amt)
        Me.Controls.Add(Me.lbl_cshbck_amt)
        Me.Controls.Add(Me.txt_sale_amt)
        Me.Controls.Add(Me.lbl_sale_amt)
        Me.Controls.Add(Me.txt_current_bal)
        Me.Controls.Add(Me.lbl_current_bal)
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.cmd_ok)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTransAmt"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Transaction Amount"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents lbl_current_bal As System.Windows.Forms.Label
    Friend WithEvents txt_current_bal As System.Windows.Forms.TextBox
    Friend WithEvents txt_sale_amt As System.Windows.Forms.TextBox
    Friend WithEvents lbl_sale_amt As System.Windows.Forms.Label
    Friend WithEvents txt_cshbck_amt As System.Windows.Forms.TextBox
    Friend WithEvents lbl_cshbck_amt As System.Windows.Forms.Label
    Friend WithEvents txt_total_trans_amt As System.Windows.Forms.TextBox
    Friend WithEvents lbl_total_trans_amt As System.Windows.Forms.Label
    Friend WithEvents lbl_crd_exp_dt As System.Windows.Forms.Label
    Friend WithEvents lbl_exp_dt_val As System.Windows.Forms.Label
#End Region

End Class
