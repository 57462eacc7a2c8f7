<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQueuedGiftCardTransactions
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dataGridView_GiftCards = New System.Windows.Forms.DataGridView
        Me.CardNumberDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.AmountDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dataSet_PendingTransactions = New System.Data.DataSet
        Me.dataTable_PendingTransactions = New System.Data.DataTable
        Me.dataColumn_CardNumber = New System.Data.DataColumn
        Me.dataColumn_Amount = New System.Data.DataColumn
        Me.panel_CardOptions = New System.Windows.Forms.Panel
        Me.button_RemoveGiftCard = New System.Windows.Forms.Button
        Me.label3 = New System.Windows.Forms.Label
        Me.button_ModifyGiftCard = New System.Windows.Forms.Button
        Me.label_Caption = New System.Windows.Forms.Label
        Me.button_Close = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        CType(Me.dataGridView_GiftCards, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataSet_PendingTransactions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataTable_PendingTransactions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panel_CardOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'dataGridView_GiftCards
        '
        Me.dataGridView_GiftCards.AllowUserToAddRows = False
        Me.dataGridView_GiftCards.AllowUserToDeleteRows = False
        Me.dataGridView_GiftCards.AllowUserToResizeColumns = False
        Me.dataGridView_GiftCards.AllowUserToResizeRows = False
        Me.dataGridView_GiftCards.AutoGenerateColumns = False
        Me.dataGridView_GiftCards.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dataGridView_GiftCards.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridView_GiftCards.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dataGridView_GiftCards.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dataGridView_GiftCards.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.CardNumberDataGridViewTextBoxColumn, Me.AmountDataGridViewTextBoxColumn})
        Me.dataGridView_GiftCards.DataMember = "PendingTransactions"
        Me.dataGridView_GiftCards.DataSource = Me.dataSet_PendingTransactions
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dataGridView_GiftCards.DefaultCellStyle = DataGridViewCellStyle2
        Me.dataGridView_GiftCards.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dataGridView_GiftCards.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dataGridView_GiftCards.Location = New System.Drawing.Point(16, 58)
        Me.dataGridView_GiftCards.MultiSelect = False
        Me.dataGridView_GiftCards.Name = "dataGridView_GiftCards"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dataGridView_GiftCards.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dataGridView_GiftCards.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        Me.dataGridView_GiftCards.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGridView_GiftCards.ShowEditingIcon = False
        Me.dataGridView_GiftCards.Size = New System.Drawing.Size(400, 188)
        Me.dataGridView_GiftCards.TabIndex = 11
        '
        'CardNumberDataGridViewTextBoxColumn
        '
        Me.CardNumberDataGridViewTextBoxColumn.DataPropertyName = "Card Number"
        Me.CardNumberDataGridViewTextBoxColumn.FillWeight = 77.32314!
        Me.CardNumberDataGridViewTextBoxColumn.HeaderText = "Card Number"
        Me.CardNumberDataGridViewTextBoxColumn.Name = "CardNumberDataGridViewTextBoxColumn"
        Me.CardNumberDataGridViewTextBoxColumn.ReadOnly = True
        '
        'AmountDataGridViewTextBoxColumn
        '
        Me.AmountDataGridViewTextBoxColumn.DataPropertyName = "Amount"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopRight
        DataGridViewCellStyle4.Format = "C2"
        Me.AmountDataGridViewTextBoxColumn.DefaultCellStyle = DataGridViewCellStyle4
        Me.AmountDataGridViewTextBoxColumn.FillWeight = 47.53472!
        Me.AmountDataGridViewTextBoxColumn.HeaderText = "Amount"
        Me.AmountDataGridViewTextBoxColumn.Name = "AmountDataGridViewTextBoxColumn"
        Me.AmountDataGridViewTextBoxColumn.ReadOnly = True
        '
        'dataSet_PendingTransactions
        '
        Me.dataSet_PendingTransactions.DataSetName = "PendingTransactions"
        Me.dataSet_PendingTransactions.Tables.AddRange(New System.Data.DataTable() {Me.dataTable_PendingTransactions})
        '
        'dataTable_PendingTransactions
        '
        Me.dataTable_PendingTransactions.Columns.AddRange(New System.Data.DataColumn() {Me.dataColumn_CardNumber, Me.dataColumn_Amount})
        Me.dataTable_PendingTransactions.TableName = "PendingTransactions"
        '
        'dataColumn_CardNumber
        '
        Me.dataColumn_CardNumber.Caption = "Card Number"
        Me.dataColumn_CardNumber.ColumnName = "Card Number"
        '
        'dataColumn_Amount
        '
        Me.dataColumn_Amount.ColumnName = "Amount"
        Me.dataColumn_Amount.DataType = GetType(Double)
        '
        'panel_CardOptions
        '
        Me.panel_CardOptions.Controls.Add(Me.button_RemoveGiftCard)
        Me.panel_CardOptions.Controls.Add(Me.label3)
        Me.panel_CardOptions.Controls.Add(Me.button_ModifyGiftCard)
        Me.panel_CardOptions.Dock = System.Windows.Forms.DockStyle.Right
        Me.panel_CardOptions.Location = New System.Drawing.Point(416, 16)
        Me.panel_CardOptions.Name = "panel_CardOptions"
        Me.panel_CardOptions.Padding = New System.Windows.Forms.Padding(8, 60, 8, 8)
        Me.panel_CardOptions.Size = New System.Drawing.Size(102, 230)
        Me.panel_CardOptions.TabIndex = 14
        Me.panel_CardOptions.Visible = False
        '
        'button_RemoveGiftCard
        '
        Me.button_RemoveGiftCard.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_RemoveGiftCard.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_RemoveGiftCard.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_RemoveGiftCard.Location = New System.Drawing.Point(8, 123)
        Me.button_RemoveGiftCard.Name = "button_RemoveGiftCard"
        Me.button_RemoveGiftCard.Size = New System.Drawing.Size(86, 50)
        Me.button_RemoveGiftCard.TabIndex = 9
        Me.button_RemoveGiftCard.Text = "Remove"
        Me.button_RemoveGiftCard.UseVisualStyleBackColor = True
        '
        'label3
        '
        Me.label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.label3.Location = New System.Drawing.Point(8, 110)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(86, 13)
        Me.label3.TabIndex = 10
        '
        'button_ModifyGiftCard
        '
        Me.button_ModifyGiftCard.Dock = System.Windows.Forms.DockStyle.Top
        Me.button_ModifyGiftCard.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_ModifyGiftCard.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_ModifyGiftCard.Location = New System.Drawing.Point(8, 60)
        Me.button_ModifyGiftCard.Name = "button_ModifyGiftCard"
        Me.button_ModifyGiftCard.Size = New System.Drawing.Size(86, 50)
        Me.button_ModifyGiftCard.TabIndex = 8
        Me.button_ModifyGiftCard.Text = "Modify"
        Me.button_ModifyGiftCard.UseVisualStyleBackColor = True
        '
        'label_Caption
        '
        Me.label_Caption.Dock = System.Windows.Forms.DockStyle.Top
        Me.label_Caption.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label_Caption.Location = New System.Drawing.Point(16, 16)
        Me.label_Caption.Name = "label_Caption"
        Me.label_Caption.Size = New System.Drawing.Size(400, 42)
        Me.label_Caption.TabIndex = 10
        Me.label_Caption.Text = "Pending Transactions"
        '
        'button_Close
        '
        Me.button_Close.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.button_Close.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.button_Close.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.button_Close.Location = New System.Drawing.Point(16, 196)
        Me.button_Close.Name = "button_Close"
        Me.button_Close.Size = New System.Drawing.Size(400, 50)
        Me.button_Close.TabIndex = 15
        Me.button_Close.Text = "Close"
        Me.button_Close.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label1.Location = New System.Drawing.Point(16, 183)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(400, 13)
        Me.Label1.TabIndex = 17
        '
        'frmQueuedGiftCardTransactions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 262)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.button_Close)
        Me.Controls.Add(Me.dataGridView_GiftCards)
        Me.Controls.Add(Me.label_Caption)
        Me.Controls.Add(Me.panel_CardOptions)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmQueuedGiftCardTransactions"
        Me.Padding = New System.Windows.Forms.Padding(16)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pending Transactions"
        Me.TopMost = True
        CType(Me.dataGridView_GiftCards, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataSet_PendingTransactions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataTable_PendingTransactions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panel_CardOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents dataGridView_GiftCards As System.Windows.Forms.DataGridView
    Private WithEvents panel_CardOptions As System.Windows.Forms.Panel
    Private WithEvents button_RemoveGiftCard As System.Windows.Forms.Button
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents button_ModifyGiftCard As System.Windows.Forms.Button
    Private WithEvents label_Caption As System.Windows.Forms.Label
    Private WithEvents button_Close As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dataSet_PendingTransactions As System.Data.DataSet
    Friend WithEvents dataTable_PendingTransactions As System.Data.DataTable
    Friend WithEvents dataColumn_CardNumber As System.Data.DataColumn
    Friend WithEvents dataColumn_Amount As System.Data.DataColumn
    Friend WithEvents CardNumberDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AmountDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
