<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGiftCardOptions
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.button_ToggleCollapse = New System.Windows.Forms.Button()
        Me.button_Close = New System.Windows.Forms.Button()
        Me.panel_Options = New System.Windows.Forms.Panel()
        Me.button_PendingTransactions = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.button_CheckBalance = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.button_Redeem = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.button_Return = New System.Windows.Forms.Button()
        Me.label4 = New System.Windows.Forms.Label()
        Me.button_Sale = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.panel_Options.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.button_ToggleCollapse)
        Me.Panel1.Controls.Add(Me.button_Close)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(16, 396)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(227, 50)
        Me.Panel1.TabIndex = 2
        '
        'button_ToggleCollapse
        '
        Me.button_ToggleCollapse.Dock = System.Windows.Forms.DockStyle.Right
        Me.button_ToggleCollapse.Font = New System.Drawing.Font("Wingdings", 24.0!)
        Me.button_ToggleCollapse.Location = New System.Drawing.Point(177, 0)
        Me.button_ToggleCollapse.Name = "button_ToggleCollapse"
        Me.button_ToggleCollapse.Size = New System.Drawing.Size(50, 50)
        Me.button_ToggleCollapse.TabIndex = 1
        Me.button_ToggleCollapse.Text = "é"
        Me.button_ToggleCollapse.UseVisualStyleBackColor = True
        '
        'button_Close
        '
        Me.button_Close.Dock = System.Windows.Forms.DockStyle.Left
        Me.button_Close.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold)
        Me.button_Close.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_Close.Location = New System.Drawing.Point(0, 0)
        Me.button_Close.Name = "button_Close"
        Me.button_Close.Size = New System.Drawing.Size(150, 50)
        Me.button_Close.TabIndex = 0
        Me.button_Close.Text = "CLOSE"
        Me.button_Close.UseVisualStyleBackColor = True
        '
        'panel_Options
        '
        Me.panel_Options.AutoSize = True
        Me.panel_Options.Controls.Add(Me.button_PendingTransactions)
        Me.panel_Options.Controls.Add(Me.Label3)
        Me.panel_Options.Controls.Add(Me.button_CheckBalance)
        Me.panel_Options.Controls.Add(Me.Label1)
        Me.panel_Options.Controls.Add(Me.button_Redeem)
        Me.panel_Options.Controls.Add(Me.Label5)
        Me.panel_Options.Controls.Add(Me.button_Return)
        Me.panel_Options.Controls.Add(Me.label4)
        Me.panel_Options.Controls.Add(Me.button_Sale)
        Me.panel_Options.Dock = System.Windows.Forms.DockStyle.Top
        Me.panel_Options.Location = New System.Drawing.Point(16, 16)
        Me.panel_Options.Name = "panel_Options"
        Me.panel_Options.Size = New System.Drawing.Size(227, 334)
        Me.panel_Options.TabIndex = 1
        '
        'button_PendingTransactions
        '
        Me.button_PendingTransactions.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_PendingTransactions.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_PendingTransactions.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_PendingTransactions.Location = New System.Drawing.Point(0, 284)
        Me.button_PendingTransactions.Name = "button_PendingTransactions"
        Me.button_PendingTransactions.Size = New System.Drawing.Size(227, 50)
        Me.button_PendingTransactions.TabIndex = 4
        Me.button_PendingTransactions.Text = "Pending Transactions"
        Me.button_PendingTransactions.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(0, 236)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(227, 48)
        Me.Label3.TabIndex = 30
        '
        'button_CheckBalance
        '
        Me.button_CheckBalance.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_CheckBalance.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_CheckBalance.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_CheckBalance.Location = New System.Drawing.Point(0, 186)
        Me.button_CheckBalance.Name = "button_CheckBalance"
        Me.button_CheckBalance.Size = New System.Drawing.Size(227, 50)
        Me.button_CheckBalance.TabIndex = 3
        Me.button_CheckBalance.Text = "CHECK BALANCE"
        Me.button_CheckBalance.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(0, 174)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(227, 12)
        Me.Label1.TabIndex = 28
        '
        'button_Redeem
        '
        Me.button_Redeem.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_Redeem.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_Redeem.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_Redeem.Location = New System.Drawing.Point(0, 124)
        Me.button_Redeem.Name = "button_Redeem"
        Me.button_Redeem.Size = New System.Drawing.Size(227, 50)
        Me.button_Redeem.TabIndex = 2
        Me.button_Redeem.Text = "REDEEM"
        Me.button_Redeem.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(0, 112)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(227, 12)
        Me.Label5.TabIndex = 32
        '
        'button_Return
        '
        Me.button_Return.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_Return.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_Return.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_Return.Location = New System.Drawing.Point(0, 62)
        Me.button_Return.Name = "button_Return"
        Me.button_Return.Size = New System.Drawing.Size(227, 50)
        Me.button_Return.TabIndex = 1
        Me.button_Return.Text = "RETURN"
        Me.button_Return.UseVisualStyleBackColor = True
        '
        'label4
        '
        Me.label4.Dock = System.Windows.Forms.DockStyle.Top
        Me.label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.label4.Location = New System.Drawing.Point(0, 50)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(227, 12)
        Me.label4.TabIndex = 25
        '
        'button_Sale
        '
        Me.button_Sale.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_Sale.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_Sale.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_Sale.Location = New System.Drawing.Point(0, 0)
        Me.button_Sale.Name = "button_Sale"
        Me.button_Sale.Size = New System.Drawing.Size(227, 50)
        Me.button_Sale.TabIndex = 0
        Me.button_Sale.Text = "SALE"
        Me.button_Sale.UseVisualStyleBackColor = True
        '
        'frmGiftCardOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(259, 462)
        Me.ControlBox = False
        Me.Controls.Add(Me.panel_Options)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGiftCardOptions"
        Me.Padding = New System.Windows.Forms.Padding(16)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Card Options"
        Me.TopMost = True
        Me.Panel1.ResumeLayout(False)
        Me.panel_Options.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents button_ToggleCollapse As System.Windows.Forms.Button
    Private WithEvents button_Close As System.Windows.Forms.Button
    Friend WithEvents panel_Options As System.Windows.Forms.Panel
    Private WithEvents button_PendingTransactions As System.Windows.Forms.Button
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents button_CheckBalance As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents button_Redeem As System.Windows.Forms.Button
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents button_Return As System.Windows.Forms.Button
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents button_Sale As System.Windows.Forms.Button
End Class
