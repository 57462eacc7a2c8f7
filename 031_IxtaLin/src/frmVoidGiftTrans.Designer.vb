<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVoidGiftTrans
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.textbox_POSTransId = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.textbox_RenvoliaTransId = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.textBox_Amount = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.button_Void = New System.Windows.Forms.Button()
        Me.button_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(13, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "POS Trans #:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'textbox_POSTransId
        '
        Me.textbox_POSTransId.Location = New System.Drawing.Point(119, 12)
        Me.textbox_POSTransId.Name = "textbox_POSTransId"
        Me.textbox_POSTransId.Size = New System.Drawing.Size(100, 20)
        Me.textbox_POSTransId.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(13, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Link #:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'textbox_RenvoliaTransId
        '
        Me.textbox_RenvoliaTransId.Location = New System.Drawing.Point(119, 38)
        Me.textbox_RenvoliaTransId.Name = "textbox_RenvoliaTransId"
        Me.textbox_RenvoliaTransId.Size = New System.Drawing.Size(100, 20)
        Me.textbox_RenvoliaTransId.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(13, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Amount:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'textBox_Amount
        '
        Me.textBox_Amount.Location = New System.Drawing.Point(119, 64)
        Me.textBox_Amount.Name = "textBox_Amount"
        Me.textBox_Amount.Size = New System.Drawing.Size(100, 20)
        Me.textBox_Amount.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(13, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Label1"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(119, 90)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(100, 20)
        Me.TextBox4.TabIndex = 7
        '
        'button_Void
        '
        Me.button_Void.Location = New System.Drawing.Point(248, 12)
        Me.button_Void.Name = "button_Void"
        Me.button_Void.Size = New System.Drawing.Size(75, 23)
        Me.button_Void.TabIndex = 8
        Me.button_Void.Text = "Void Trans"
        Me.button_Void.UseVisualStyleBackColor = True
        '
        'button_Cancel
        '
        Me.button_Cancel.Location = New System.Drawing.Point(248, 41)
        Me.button_Cancel.Name = "button_Cancel"
        Me.button_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.button_Cancel.TabIndex = 9
        Me.button_Cancel.Text = "Cancel"
        Me.button_Cancel.UseVisualStyleBackColor = True
        '
        'frmVoidGiftTrans
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(343, 122)
        Me.ControlBox = False
        Me.Controls.Add(Me.button_Cancel)
        Me.Controls.Add(Me.button_Void)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.textBox_Amount)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.textbox_RenvoliaTransId)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.textbox_POSTransId)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVoidGiftTrans"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Void Transaction"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents textbox_POSTransId As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents textbox_RenvoliaTransId As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents textBox_Amount As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents button_Void As System.Windows.Forms.Button
    Friend WithEvents button_Cancel As System.Windows.Forms.Button
End Class
