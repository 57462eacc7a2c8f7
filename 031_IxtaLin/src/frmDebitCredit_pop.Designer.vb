<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebitCredit_pop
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
        Me.opt_debit = New System.Windows.Forms.RadioButton()
        Me.opt_credit = New System.Windows.Forms.RadioButton()
        Me.cmd_ok = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'opt_debit
        '
        Me.opt_debit.Checked = True
        Me.opt_debit.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.opt_debit.Location = New System.Drawing.Point(12, 12)
        Me.opt_debit.Name = "opt_debit"
        Me.opt_debit.Size = New System.Drawing.Size(133, 20)
        Me.opt_debit.TabIndex = 0
        Me.opt_debit.TabStop = True
        Me.opt_debit.Text = "Debit Card"
        Me.opt_debit.UseVisualStyleBackColor = True
        '
        'opt_credit
        '
        Me.opt_credit.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.opt_credit.Location = New System.Drawing.Point(12, 38)
        Me.opt_credit.Name = "opt_credit"
        Me.opt_credit.Size = New System.Drawing.Size(133, 20)
        Me.opt_credit.TabIndex = 1
        Me.opt_credit.Text = "Credit Card"
        Me.opt_credit.UseVisualStyleBackColor = True
        '
        'cmd_ok
        '
        Me.cmd_ok.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmd_ok.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmd_ok.Location = New System.Drawing.Point(132, 76)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(65, 32)
        Me.cmd_ok.TabIndex = 2
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'frmDebitCredit_pop
        '
        Me.AcceptButton = Me.cmd_ok
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(202, 113)
        Me.Controls.Add(Me.cmd_ok)
        Me.Controls.Add(Me.opt_credit)
        Me.Controls.Add(Me.opt_debit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDebitCredit_pop"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Debit/Credit Option"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents opt_debit As System.Windows.Forms.RadioButton
    Friend WithEvents opt_credit As System.Windows.Forms.RadioButton
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
End Class
