<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKeyPad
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
        Me.button_1 = New System.Windows.Forms.Button()
        Me.button_2 = New System.Windows.Forms.Button()
        Me.button_3 = New System.Windows.Forms.Button()
        Me.button_4 = New System.Windows.Forms.Button()
        Me.button_5 = New System.Windows.Forms.Button()
        Me.button_6 = New System.Windows.Forms.Button()
        Me.button_7 = New System.Windows.Forms.Button()
        Me.button_8 = New System.Windows.Forms.Button()
        Me.button_9 = New System.Windows.Forms.Button()
        Me.button_0 = New System.Windows.Forms.Button()
        Me.button_Decimal = New System.Windows.Forms.Button()
        Me.button_Bksp = New System.Windows.Forms.Button()
        Me.button_Clear = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'button_1
        '
        Me.button_1.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_1.Location = New System.Drawing.Point(12, 124)
        Me.button_1.Name = "button_1"
        Me.button_1.Size = New System.Drawing.Size(50, 50)
        Me.button_1.TabIndex = 6
        Me.button_1.Text = "1"
        Me.button_1.UseVisualStyleBackColor = True
        '
        'button_2
        '
        Me.button_2.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_2.Location = New System.Drawing.Point(68, 124)
        Me.button_2.Name = "button_2"
        Me.button_2.Size = New System.Drawing.Size(50, 50)
        Me.button_2.TabIndex = 7
        Me.button_2.Text = "2"
        Me.button_2.UseVisualStyleBackColor = True
        '
        'button_3
        '
        Me.button_3.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_3.Location = New System.Drawing.Point(124, 124)
        Me.button_3.Name = "button_3"
        Me.button_3.Size = New System.Drawing.Size(50, 50)
        Me.button_3.TabIndex = 8
        Me.button_3.Text = "3"
        Me.button_3.UseVisualStyleBackColor = True
        '
        'button_4
        '
        Me.button_4.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_4.Location = New System.Drawing.Point(12, 68)
        Me.button_4.Name = "button_4"
        Me.button_4.Size = New System.Drawing.Size(50, 50)
        Me.button_4.TabIndex = 3
        Me.button_4.Text = "4"
        Me.button_4.UseVisualStyleBackColor = True
        '
        'button_5
        '
        Me.button_5.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_5.Location = New System.Drawing.Point(68, 68)
        Me.button_5.Name = "button_5"
        Me.button_5.Size = New System.Drawing.Size(50, 50)
        Me.button_5.TabIndex = 4
        Me.button_5.Text = "5"
        Me.button_5.UseVisualStyleBackColor = True
        '
        'button_6
        '
        Me.button_6.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_6.Location = New System.Drawing.Point(124, 68)
        Me.button_6.Name = "button_6"
        Me.button_6.Size = New System.Drawing.Size(50, 50)
        Me.button_6.TabIndex = 5
        Me.button_6.Text = "6"
        Me.button_6.UseVisualStyleBackColor = True
        '
        'button_7
        '
        Me.button_7.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_7.Location = New System.Drawing.Point(12, 12)
        Me.button_7.Name = "button_7"
        Me.button_7.Size = New System.Drawing.Size(50, 50)
        Me.button_7.TabIndex = 0
        Me.button_7.Text = "7"
        Me.button_7.UseVisualStyleBackColor = True
        '
        'button_8
        '
        Me.button_8.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_8.Location = New System.Drawing.Point(68, 12)
        Me.button_8.Name = "button_8"
        Me.button_8.Size = New System.Drawing.Size(50, 50)
        Me.button_8.TabIndex = 1
        Me.button_8.Text = "8"
        Me.button_8.UseVisualStyleBackColor = True
        '
        'button_9
        '
        Me.button_9.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_9.Location = New System.Drawing.Point(124, 12)
        Me.button_9.Name = "button_9"
        Me.button_9.Size = New System.Drawing.Size(50, 50)
        Me.button_9.TabIndex = 2
        Me.button_9.Text = "9"
        Me.button_9.UseVisualStyleBackColor = True
        '
        'button_0
        '
        Me.button_0.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_0.Location = New System.Drawing.Point(12, 180)
        Me.button_0.Name = "button_0"
        Me.button_0.Size = New System.Drawing.Size(106, 50)
        Me.button_0.TabIndex = 9
        Me.button_0.Text = "0"
        Me.button_0.UseVisualStyleBackColor = True
        '
        'button_Decimal
        '
        Me.button_Decimal.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_Decimal.Location = New System.Drawing.Point(124, 180)
        Me.button_Decimal.Name = "button_Decimal"
        Me.button_Decimal.Size = New System.Drawing.Size(50, 50)
        Me.button_Decimal.TabIndex = 10
        Me.button_Decimal.Text = "."
        Me.button_Decimal.UseVisualStyleBackColor = True
        '
        'button_Bksp
        '
        Me.button_Bksp.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_Bksp.Location = New System.Drawing.Point(180, 12)
        Me.button_Bksp.Name = "button_Bksp"
        Me.button_Bksp.Size = New System.Drawing.Size(106, 50)
        Me.button_Bksp.TabIndex = 11
        Me.button_Bksp.Text = "BKSP"
        Me.button_Bksp.UseVisualStyleBackColor = True
        '
        'button_Clear
        '
        Me.button_Clear.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.button_Clear.Location = New System.Drawing.Point(180, 68)
        Me.button_Clear.Name = "button_Clear"
        Me.button_Clear.Size = New System.Drawing.Size(106, 50)
        Me.button_Clear.TabIndex = 12
        Me.button_Clear.Text = "CLR"
        Me.button_Clear.UseVisualStyleBackColor = True
        '
        'frmKeyPad
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(299, 244)
        Me.ControlBox = False
        Me.Controls.Add(Me.button_Decimal)
        Me.Controls.Add(Me.button_9)
        Me.Controls.Add(Me.button_Clear)
        Me.Controls.Add(Me.button_Bksp)
        Me.Controls.Add(Me.button_0)
        Me.Controls.Add(Me.button_8)
        Me.Controls.Add(Me.button_6)
        Me.Controls.Add(Me.button_5)
        Me.Controls.Add(Me.button_7)
        Me.Controls.Add(Me.button_3)
        Me.Controls.Add(Me.button_4)
        Me.Controls.Add(Me.button_2)
        Me.Controls.Add(Me.button_1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximumSize = New System.Drawing.Size(305, 250)
        Me.MinimumSize = New System.Drawing.Size(305, 250)
        Me.Name = "frmKeyPad"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents button_1 As System.Windows.Forms.Button
    Friend WithEvents button_2 As System.Windows.Forms.Button
    Friend WithEvents button_3 As System.Windows.Forms.Button
    Friend WithEvents button_4 As System.Windows.Forms.Button
    Friend WithEvents button_5 As System.Windows.Forms.Button
    Friend WithEvents button_6 As System.Windows.Forms.Button
    Friend WithEvents button_7 As System.Windows.Forms.Button
    Friend WithEvents button_8 As System.Windows.Forms.Button
    Friend WithEvents button_9 As System.Windows.Forms.Button
    Friend WithEvents button_0 As System.Windows.Forms.Button
    Friend WithEvents button_Decimal As System.Windows.Forms.Button
    Friend WithEvents button_Bksp As System.Windows.Forms.Button
    Friend WithEvents button_Clear As System.Windows.Forms.Button
End Class
