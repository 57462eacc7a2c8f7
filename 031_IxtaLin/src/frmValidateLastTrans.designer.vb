<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmValidateLastTrans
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
    Me.panel_LastTransaction_Renvolia = New System.Windows.Forms.Panel
    Me.textBox_LastTransaction_Renvolia = New System.Windows.Forms.TextBox
    Me.Label1 = New System.Windows.Forms.Label
    Me.panel_LastTransaction_Terminal = New System.Windows.Forms.Panel
    Me.textBox_LastTransaction_Terminal = New System.Windows.Forms.TextBox
    Me.Label2 = New System.Windows.Forms.Label
    Me.Panel3 = New System.Windows.Forms.Panel
    Me.button_VoidTrans = New System.Windows.Forms.Button
    Me.Label3 = New System.Windows.Forms.Label
    Me.button_Close = New System.Windows.Forms.Button
    Me.panel_LastTransaction_Renvolia.SuspendLayout()
    Me.panel_LastTransaction_Terminal.SuspendLayout()
    Me.Panel3.SuspendLayout()
    Me.SuspendLayout()
    '
    'panel_LastTransaction_Renvolia
    '
    Me.panel_LastTransaction_Renvolia.Controls.Add(Me.textBox_LastTransaction_Renvolia)
    Me.panel_LastTransaction_Renvolia.Controls.Add(Me.Label1)
    Me.panel_LastTransaction_Renvolia.Dock = System.Windows.Forms.DockStyle.Left
    Me.panel_LastTransaction_Renvolia.Location = New System.Drawing.Point(0, 0)
    Me.panel_LastTransaction_Renvolia.Name = "panel_LastTransaction_Renvolia"
    Me.panel_LastTransaction_Renvolia.Padding = New System.Windows.Forms.Padding(16)
    Me.panel_LastTransaction_Renvolia.Size = New System.Drawing.Size(300, 212)
    Me.panel_LastTransaction_Renvolia.TabIndex = 0
    '
    'textBox_LastTransaction_Renvolia
    '
    Me.textBox_LastTransaction_Renvolia.Dock = System.Windows.Forms.DockStyle.Fill
    Me.textBox_LastTransaction_Renvolia.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.textBox_LastTransaction_Renvolia.Location = New System.Drawing.Point(16, 51)
    Me.textBox_LastTransaction_Renvolia.Multiline = True
    Me.textBox_LastTransaction_Renvolia.Name = "textBox_LastTransaction_Renvolia"
    Me.textBox_LastTransaction_Renvolia.ReadOnly = True
    Me.textBox_LastTransaction_Renvolia.Size = New System.Drawing.Size(268, 145)
    Me.textBox_LastTransaction_Renvolia.TabIndex = 1
    Me.textBox_LastTransaction_Renvolia.Text = "Date:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{0}" & Global.Microsoft.VisualBasic.vbCrLf & "Time:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{1}" & Global.Microsoft.VisualBasic.vbCrLf & "Trans Type:" & Global.Microsoft.VisualBasic.ChrW(9) & "{2}" & Global.Microsoft.VisualBasic.vbCrLf & "Amount:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{3}" & Global.Microsoft.VisualBasic.vbCrLf & "Result:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{5}" & Global.Microsoft.VisualBasic.vbCrLf & "Card Type:" & Global.Microsoft.VisualBasic.ChrW(9) & "{6}" & Global.Microsoft.VisualBasic.vbCrLf & "Card Number" & _
        ":" & Global.Microsoft.VisualBasic.ChrW(9) & "{7}" & Global.Microsoft.VisualBasic.vbCrLf & "Auth Code:" & Global.Microsoft.VisualBasic.ChrW(9) & "{8}"
    Me.textBox_LastTransaction_Renvolia.WordWrap = False
    '
    'Label1
    '
    Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
    Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label1.Location = New System.Drawing.Point(16, 16)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(268, 35)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "Last Trans - Renvolia"
    '
    'panel_LastTransaction_Terminal
    '
    Me.panel_LastTransaction_Terminal.Controls.Add(Me.textBox_LastTransaction_Terminal)
    Me.panel_LastTransaction_Terminal.Controls.Add(Me.Label2)
    Me.panel_LastTransaction_Terminal.Dock = System.Windows.Forms.DockStyle.Left
    Me.panel_LastTransaction_Terminal.Location = New System.Drawing.Point(300, 0)
    Me.panel_LastTransaction_Terminal.Name = "panel_LastTransaction_Terminal"
    Me.panel_LastTransaction_Terminal.Padding = New System.Windows.Forms.Padding(16)
    Me.panel_LastTransaction_Terminal.Size = New System.Drawing.Size(300, 212)
    Me.panel_LastTransaction_Terminal.TabIndex = 1
    Me.panel_LastTransaction_Terminal.Visible = False
    '
    'textBox_LastTransaction_Terminal
    '
    Me.textBox_LastTransaction_Terminal.Dock = System.Windows.Forms.DockStyle.Fill
    Me.textBox_LastTransaction_Terminal.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.textBox_LastTransaction_Terminal.Location = New System.Drawing.Point(16, 51)
    Me.textBox_LastTransaction_Terminal.Multiline = True
    Me.textBox_LastTransaction_Terminal.Name = "textBox_LastTransaction_Terminal"
    Me.textBox_LastTransaction_Terminal.ReadOnly = True
    Me.textBox_LastTransaction_Terminal.Size = New System.Drawing.Size(268, 145)
    Me.textBox_LastTransaction_Terminal.TabIndex = 1
    Me.textBox_LastTransaction_Terminal.Text = "Date:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{0}" & Global.Microsoft.VisualBasic.vbCrLf & "Time:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{1}" & Global.Microsoft.VisualBasic.vbCrLf & "Trans Type:" & Global.Microsoft.VisualBasic.ChrW(9) & "{2}" & Global.Microsoft.VisualBasic.vbCrLf & "Amount:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{3}" & Global.Microsoft.VisualBasic.vbCrLf & "Result:" & Global.Microsoft.VisualBasic.ChrW(9) & Global.Microsoft.VisualBasic.ChrW(9) & "{5}" & Global.Microsoft.VisualBasic.vbCrLf & "Card Type:" & Global.Microsoft.VisualBasic.ChrW(9) & "{6}" & Global.Microsoft.VisualBasic.vbCrLf & "Card Number" & _
        ":" & Global.Microsoft.VisualBasic.ChrW(9) & "{7}" & Global.Microsoft.VisualBasic.vbCrLf & "Auth Code:" & Global.Microsoft.VisualBasic.ChrW(9) & "{8}"
    Me.textBox_LastTransaction_Terminal.WordWrap = False
    '
    'Label2
    '
    Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
    Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label2.Location = New System.Drawing.Point(16, 16)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(268, 35)
    Me.Label2.TabIndex = 0
    Me.Label2.Text = "Last Trans - Terminal"
    '
    'Panel3
    '
    Me.Panel3.Controls.Add(Me.button_VoidTrans)
    Me.Panel3.Controls.Add(Me.Label3)
    Me.Panel3.Controls.Add(Me.button_Close)
    Me.Panel3.Dock = System.Windows.Forms.DockStyle.Left
    Me.Panel3.Location = New System.Drawing.Point(600, 0)
    Me.Panel3.Name = "Panel3"
    Me.Panel3.Padding = New System.Windows.Forms.Padding(16)
    Me.Panel3.Size = New System.Drawing.Size(107, 212)
    Me.Panel3.TabIndex = 2
    '
    'button_VoidTrans
    '
    Me.button_VoidTrans.Dock = System.Windows.Forms.DockStyle.Top
    Me.button_VoidTrans.Location = New System.Drawing.Point(16, 47)
    Me.button_VoidTrans.Name = "button_VoidTrans"
    Me.button_VoidTrans.Size = New System.Drawing.Size(75, 23)
    Me.button_VoidTrans.TabIndex = 2
    Me.button_VoidTrans.Text = "Void Trans"
    Me.button_VoidTrans.UseVisualStyleBackColor = True
    Me.button_VoidTrans.Visible = False
    '
    'Label3
    '
    Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
    Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label3.Location = New System.Drawing.Point(16, 39)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(75, 8)
    Me.Label3.TabIndex = 1
    '
    'button_Close
    '
    Me.button_Close.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.button_Close.Dock = System.Windows.Forms.DockStyle.Top
    Me.button_Close.Location = New System.Drawing.Point(16, 16)
    Me.button_Close.Name = "button_Close"
    Me.button_Close.Size = New System.Drawing.Size(75, 23)
    Me.button_Close.TabIndex = 0
    Me.button_Close.Text = "Close"
    Me.button_Close.UseVisualStyleBackColor = True
    '
    'frmValidateLastTrans
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.AutoSize = True
    Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.CancelButton = Me.button_Close
    Me.ClientSize = New System.Drawing.Size(704, 212)
    Me.Controls.Add(Me.Panel3)
    Me.Controls.Add(Me.panel_LastTransaction_Terminal)
    Me.Controls.Add(Me.panel_LastTransaction_Renvolia)
    Me.MinimumSize = New System.Drawing.Size(16, 250)
    Me.Name = "frmValidateLastTrans"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Validate Last Transaction"
    Me.TopMost = True
    Me.panel_LastTransaction_Renvolia.ResumeLayout(False)
    Me.panel_LastTransaction_Renvolia.PerformLayout()
    Me.panel_LastTransaction_Terminal.ResumeLayout(False)
    Me.panel_LastTransaction_Terminal.PerformLayout()
    Me.Panel3.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents panel_LastTransaction_Renvolia As System.Windows.Forms.Panel
  Friend WithEvents textBox_LastTransaction_Renvolia As System.Windows.Forms.TextBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents panel_LastTransaction_Terminal As System.Windows.Forms.Panel
  Friend WithEvents textBox_LastTransaction_Terminal As System.Windows.Forms.TextBox
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents Panel3 As System.Windows.Forms.Panel
  Friend WithEvents button_VoidTrans As System.Windows.Forms.Button
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents button_Close As System.Windows.Forms.Button
End Class
