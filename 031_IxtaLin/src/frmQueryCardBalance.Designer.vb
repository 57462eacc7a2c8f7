<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQueryCardBalance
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
                    'do nothing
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
        Me.lbl_exp_dt = New System.Windows.Forms.Label
        Me.button_Close = New System.Windows.Forms.Button
        Me.lbl_msg = New System.Windows.Forms.Label
        Me.textBox_Balance = New System.Windows.Forms.TextBox
        Me.button_GetBalance = New System.Windows.Forms.Button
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
        'lbl_exp_dt
        '
        Me.lbl_exp_dt.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lbl_exp_dt.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_exp_dt.Location = New System.Drawing.Point(40, 92)
        Me.lbl_exp_dt.Name = "lbl_exp_dt"
        Me.lbl_exp_dt.Size = New System.Drawing.Size(60, 20)
        Me.lbl_exp_dt.TabIndex = 3
        Me.lbl_exp_dt.Text = "Balance"
        Me.lbl_exp_dt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'button_Close
        '
        Me.button_Close.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.button_Close.CausesValidation = False
        Me.button_Close.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.button_Close.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_Close.Location = New System.Drawing.Point(196, 128)
        Me.button_Close.Name = "button_Close"
        Me.button_Close.Size = New System.Drawing.Size(84, 32)
        Me.button_Close.TabIndex = 6
        Me.button_Close.Text = "Close"
        Me.button_Close.UseVisualStyleBackColor = True
        '
        'lbl_msg
        '
        Me.lbl_msg.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl_msg.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_msg.Location = New System.Drawing.Point(0, 0)
        Me.lbl_msg.Name = "lbl_msg"
        Me.lbl_msg.Size = New System.Drawing.Size(380, 56)
        Me.lbl_msg.TabIndex = 0
        Me.lbl_msg.Text = "Please enter Card Number"
        Me.lbl_msg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'textBox_Balance
        '
        Me.textBox_Balance.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.textBox_Balance.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.textBox_Balance.Location = New System.Drawing.Point(104, 92)
        Me.textBox_Balance.Name = "textBox_Balance"
        Me.textBox_Balance.ReadOnly = True
        Me.textBox_Balance.Size = New System.Drawing.Size(80, 23)
        Me.textBox_Balance.TabIndex = 4
        Me.textBox_Balance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'button_GetBalance
        '
        Me.button_GetBalance.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.button_GetBalance.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_GetBalance.Location = New System.Drawing.Point(108, 128)
        Me.button_GetBalance.Name = "button_GetBalance"
        Me.button_GetBalance.Size = New System.Drawing.Size(85, 32)
        Me.button_GetBalance.TabIndex = 5
        Me.button_GetBalance.Text = "Get Balance"
        Me.button_GetBalance.UseVisualStyleBackColor = True
        '
        'frmQueryCardBalance
        '
        Me.AcceptButton = Me.button_GetBalance
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.button_Close
        Me.ClientSize = New System.Drawing.Size(380, 165)
        Me.ControlBox = False
        Me.Controls.Add(Me.textBox_Balance)
        Me.Controls.Add(Me.lbl_msg)
        Me.Controls.Add(Me.button_Close)
        Me.Controls.Add(Me.button_GetBalance)
        Me.Controls.Add(Me.lbl_exp_dt)
        Me.Controls.Add(Me.textBox_CardNumber)
        Me.Controls.Add(Me.lbl_card_no)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmQueryCardBalance"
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
    Friend WithEvents lbl_exp_dt As System.Windows.Forms.Label
    Friend WithEvents button_Close As System.Windows.Forms.Button
    Friend WithEvents lbl_msg As System.Windows.Forms.Label
    Friend WithEvents textBox_Balance As System.Windows.Forms.TextBox
    Friend WithEvents button_GetBalance As System.Windows.Forms.Button
End Class
