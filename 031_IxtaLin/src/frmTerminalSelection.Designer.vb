<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTerminalSelection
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
        Me.checkedListBox_Terminals = New System.Windows.Forms.CheckedListBox
        Me.label_Prompt = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        Me.button_SelectNone = New System.Windows.Forms.Button
        Me.button_SelectAll = New System.Windows.Forms.Button
        Me.button_Cancel = New System.Windows.Forms.Button
        Me.button_OK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'checkedListBox_Terminals
        '
        Me.checkedListBox_Terminals.CheckOnClick = True
        Me.checkedListBox_Terminals.FormattingEnabled = True
        Me.checkedListBox_Terminals.Location = New System.Drawing.Point(122, 53)
        Me.checkedListBox_Terminals.Name = "checkedListBox_Terminals"
        Me.checkedListBox_Terminals.Size = New System.Drawing.Size(287, 94)
        Me.checkedListBox_Terminals.TabIndex = 10
        '
        'label_Prompt
        '
        Me.label_Prompt.Dock = System.Windows.Forms.DockStyle.Top
        Me.label_Prompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label_Prompt.Location = New System.Drawing.Point(8, 8)
        Me.label_Prompt.Name = "label_Prompt"
        Me.label_Prompt.Padding = New System.Windows.Forms.Padding(8)
        Me.label_Prompt.Size = New System.Drawing.Size(401, 45)
        Me.label_Prompt.TabIndex = 8
        Me.label_Prompt.Text = "Please select terminals"
        Me.label_Prompt.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(16, 53)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(100, 18)
        Me.label1.TabIndex = 9
        Me.label1.Text = "Select Terminal(s):"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'button_SelectNone
        '
        Me.button_SelectNone.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button_SelectNone.Location = New System.Drawing.Point(66, 127)
        Me.button_SelectNone.Name = "button_SelectNone"
        Me.button_SelectNone.Size = New System.Drawing.Size(50, 20)
        Me.button_SelectNone.TabIndex = 4
        Me.button_SelectNone.Text = "None"
        Me.button_SelectNone.UseVisualStyleBackColor = True
        '
        'button_SelectAll
        '
        Me.button_SelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button_SelectAll.Location = New System.Drawing.Point(66, 106)
        Me.button_SelectAll.Name = "button_SelectAll"
        Me.button_SelectAll.Size = New System.Drawing.Size(50, 20)
        Me.button_SelectAll.TabIndex = 5
        Me.button_SelectAll.Text = "All"
        Me.button_SelectAll.UseVisualStyleBackColor = True
        '
        'button_Cancel
        '
        Me.button_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.button_Cancel.Location = New System.Drawing.Point(423, 40)
        Me.button_Cancel.Name = "button_Cancel"
        Me.button_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.button_Cancel.TabIndex = 6
        Me.button_Cancel.Text = "Cancel"
        Me.button_Cancel.UseVisualStyleBackColor = True
        '
        'button_OK
        '
        Me.button_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.button_OK.Location = New System.Drawing.Point(423, 11)
        Me.button_OK.Name = "button_OK"
        Me.button_OK.Size = New System.Drawing.Size(75, 23)
        Me.button_OK.TabIndex = 7
        Me.button_OK.Text = "OK"
        Me.button_OK.UseVisualStyleBackColor = True
        '
        'frmTerminalSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(509, 163)
        Me.ControlBox = False
        Me.Controls.Add(Me.checkedListBox_Terminals)
        Me.Controls.Add(Me.label_Prompt)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.button_SelectNone)
        Me.Controls.Add(Me.button_SelectAll)
        Me.Controls.Add(Me.button_Cancel)
        Me.Controls.Add(Me.button_OK)
        Me.MinimumSize = New System.Drawing.Size(525, 125)
        Me.Name = "frmTerminalSelection"
        Me.Padding = New System.Windows.Forms.Padding(8, 8, 100, 8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Terminal Selection"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents checkedListBox_Terminals As System.Windows.Forms.CheckedListBox
    Private WithEvents label_Prompt As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents button_SelectNone As System.Windows.Forms.Button
    Private WithEvents button_SelectAll As System.Windows.Forms.Button
    Private WithEvents button_Cancel As System.Windows.Forms.Button
    Private WithEvents button_OK As System.Windows.Forms.Button
End Class
