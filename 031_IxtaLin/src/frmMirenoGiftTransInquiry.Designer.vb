<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMirenoGiftTransInquiry
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Me.lst_crd_hist = New System.Windows.Forms.ListView
        Me.transAmt = New System.Windows.Forms.ColumnHeader
        Me.TransBalance = New System.Windows.Forms.ColumnHeader
        Me.transDate = New System.Windows.Forms.ColumnHeader
        Me.transLoc = New System.Windows.Forms.ColumnHeader
        Me.tranReg = New System.Windows.Forms.ColumnHeader
        Me.transNo = New System.Windows.Forms.ColumnHeader
        Me.transCsh = New System.Windows.Forms.ColumnHeader
        Me.transVoided = New System.Windows.Forms.ColumnHeader
        Me.cmd_ok = New System.Windows.Forms.Button
        Me.lbl_balance = New System.Windows.Forms.Label
        Me.lbl_bal_val = New System.Windows.Forms.Label
        Me.lbl_card_no = New System.Windows.Forms.Label
        Me.lbl_card_no_val = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lst_crd_hist
        '
        Me.lst_crd_hist.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lst_crd_hist.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lst_crd_hist.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.transAmt, Me.TransBalance, Me.transDate, Me.transLoc, Me.tranReg, Me.transNo, Me.transCsh, Me.transVoided})
        Me.lst_crd_hist.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lst_crd_hist.FullRowSelect = True
        Me.lst_crd_hist.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lst_crd_hist.LabelWrap = False
        Me.lst_crd_hist.Location = New System.Drawing.Point(4, 40)
        Me.lst_crd_hist.MultiSelect = False
        Me.lst_crd_hist.Name = "lst_crd_hist"
        Me.lst_crd_hist.Size = New System.Drawing.Size(665, 192)
        Me.lst_crd_hist.TabIndex = 1
        Me.lst_crd_hist.UseCompatibleStateImageBehavior = False
        Me.lst_crd_hist.View = System.Windows.Forms.View.Details
        '
        'transAmt
        '
        Me.transAmt.Text = "Amount"
        Me.transAmt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.transAmt.Width = 70
        '
        'TransBalance
        '
        Me.TransBalance.Text = "Balance"
        Me.TransBalance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TransBalance.Width = 70
        '
        'transDate
        '
        Me.transDate.Text = "Date Time"
        Me.transDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.transDate.Width = 180
        '
        'transLoc
        '
        Me.transLoc.Text = "Loc#"
        '
        'tranReg
        '
        Me.tranReg.Text = "Register"
        Me.tranReg.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tranReg.Width = 65
        '
        'transNo
        '
        Me.transNo.Text = "Trans. #"
        Me.transNo.Width = 70
        '
        'transCsh
        '
        Me.transCsh.Text = "Cashier"
        Me.transCsh.Width = 70
        '
        'transVoided
        '
        Me.transVoided.Text = "Voided"
        Me.transVoided.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_ok.Location = New System.Drawing.Point(581, 240)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(87, 27)
        Me.cmd_ok.TabIndex = 4
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'lbl_balance
        '
        Me.lbl_balance.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_balance.Location = New System.Drawing.Point(4, 8)
        Me.lbl_balance.Name = "lbl_balance"
        Me.lbl_balance.Size = New System.Drawing.Size(108, 23)
        Me.lbl_balance.TabIndex = 5
        Me.lbl_balance.Text = "Card Balance"
        Me.lbl_balance.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_bal_val
        '
        Me.lbl_bal_val.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_bal_val.Location = New System.Drawing.Point(116, 0)
        Me.lbl_bal_val.Name = "lbl_bal_val"
        Me.lbl_bal_val.Size = New System.Drawing.Size(104, 36)
        Me.lbl_bal_val.TabIndex = 6
        Me.lbl_bal_val.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_card_no
        '
        Me.lbl_card_no.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_card_no.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.lbl_card_no.Location = New System.Drawing.Point(346, 8)
        Me.lbl_card_no.Name = "lbl_card_no"
        Me.lbl_card_no.Size = New System.Drawing.Size(108, 23)
        Me.lbl_card_no.TabIndex = 7
        Me.lbl_card_no.Text = "Card #"
        Me.lbl_card_no.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbl_card_no_val
        '
        Me.lbl_card_no_val.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_card_no_val.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold)
        Me.lbl_card_no_val.Location = New System.Drawing.Point(460, 1)
        Me.lbl_card_no_val.Name = "lbl_card_no_val"
        Me.lbl_card_no_val.Size = New System.Drawing.Size(208, 36)
        Me.lbl_card_no_val.TabIndex = 8
        Me.lbl_card_no_val.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmMirenoGiftTransInquiry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(673, 276)
        Me.Controls.Add(Me.lbl_card_no_val)
        Me.Controls.Add(Me.lbl_card_no)
        Me.Controls.Add(Me.lbl_bal_val)
        Me.Controls.Add(Me.lbl_balance)
        Me.Controls.Add(Me.cmd_ok)
        Me.Controls.Add(Me.lst_crd_hist)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMirenoGiftTransInquiry"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Card Transactions"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lst_crd_hist As System.Windows.Forms.ListView
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents lbl_balance As System.Windows.Forms.Label
    Friend WithEvents lbl_bal_val As System.Windows.Forms.Label
    Friend WithEvents transLoc As System.Windows.Forms.ColumnHeader
    Friend WithEvents tranReg As System.Windows.Forms.ColumnHeader
    Friend WithEvents transNo As System.Windows.Forms.ColumnHeader
    Friend WithEvents transCsh As System.Windows.Forms.ColumnHeader
    Friend WithEvents transAmt As System.Windows.Forms.ColumnHeader
    Friend WithEvents transDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents transVoided As System.Windows.Forms.ColumnHeader
    Friend WithEvents TransBalance As System.Windows.Forms.ColumnHeader
    Friend WithEvents lbl_card_no As System.Windows.Forms.Label
    Friend WithEvents lbl_card_no_val As System.Windows.Forms.Label
End Class
