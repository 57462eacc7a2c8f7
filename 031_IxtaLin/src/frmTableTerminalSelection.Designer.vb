<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTableTerminalSelection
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
        Me.cmd_ok = New System.Windows.Forms.Button
        Me.cmd_cancel = New System.Windows.Forms.Button
        Me.lst_table = New System.Windows.Forms.ListView
        Me.col_table = New System.Windows.Forms.ColumnHeader
        Me.cmd_sel_all = New System.Windows.Forms.Button
        Me.cmd_del_sel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmd_ok
        '
        Me.cmd_ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_ok.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmd_ok.Location = New System.Drawing.Point(11, 233)
        Me.cmd_ok.Name = "cmd_ok"
        Me.cmd_ok.Size = New System.Drawing.Size(87, 27)
        Me.cmd_ok.TabIndex = 3
        Me.cmd_ok.Text = "O&K"
        Me.cmd_ok.UseVisualStyleBackColor = True
        '
        'cmd_cancel
        '
        Me.cmd_cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_cancel.Location = New System.Drawing.Point(104, 233)
        Me.cmd_cancel.Name = "cmd_cancel"
        Me.cmd_cancel.Size = New System.Drawing.Size(87, 27)
        Me.cmd_cancel.TabIndex = 4
        Me.cmd_cancel.Text = "Cance&l"
        Me.cmd_cancel.UseVisualStyleBackColor = True
        '
        'lst_table
        '
        Me.lst_table.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lst_table.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lst_table.CheckBoxes = True
        Me.lst_table.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.col_table})
        Me.lst_table.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lst_table.FullRowSelect = True
        Me.lst_table.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lst_table.Location = New System.Drawing.Point(0, 0)
        Me.lst_table.Name = "lst_table"
        Me.lst_table.Size = New System.Drawing.Size(202, 196)
        Me.lst_table.TabIndex = 0
        Me.lst_table.UseCompatibleStateImageBehavior = False
        Me.lst_table.View = System.Windows.Forms.View.Details
        '
        'col_table
        '
        Me.col_table.Text = "Table"
        Me.col_table.Width = 133
        '
        'cmd_sel_all
        '
        Me.cmd_sel_all.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_sel_all.Location = New System.Drawing.Point(12, 200)
        Me.cmd_sel_all.Name = "cmd_sel_all"
        Me.cmd_sel_all.Size = New System.Drawing.Size(87, 27)
        Me.cmd_sel_all.TabIndex = 1
        Me.cmd_sel_all.Text = "&Select All"
        Me.cmd_sel_all.UseVisualStyleBackColor = True
        Me.cmd_sel_all.Visible = False
        '
        'cmd_del_sel
        '
        Me.cmd_del_sel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_del_sel.Location = New System.Drawing.Point(104, 200)
        Me.cmd_del_sel.Name = "cmd_del_sel"
        Me.cmd_del_sel.Size = New System.Drawing.Size(87, 27)
        Me.cmd_del_sel.TabIndex = 2
        Me.cmd_del_sel.Text = "&De-select All"
        Me.cmd_del_sel.UseVisualStyleBackColor = True
        Me.cmd_del_sel.Visible = False
        '
        'frmTableTerminalSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(204, 268)
        Me.Controls.Add(Me.cmd_del_sel)
        Me.Controls.Add(Me.cmd_sel_all)
        Me.Controls.Add(Me.lst_table)
        Me.Controls.Add(Me.cmd_cancel)
        Me.Controls.Add(Me.cmd_ok)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTableTerminalSelection"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Table Selection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmd_ok As System.Windows.Forms.Button
    Friend WithEvents cmd_cancel As System.Windows.Forms.Button
    Friend WithEvents lst_table As System.Windows.Forms.ListView
    Friend WithEvents col_table As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmd_sel_all As System.Windows.Forms.Button
    Friend WithEvents cmd_del_sel As System.Windows.Forms.Button
End Class
