''' <summary>
''' Shows a popup for choosing debit or credit card and keeps the choice as "D" or "C", updated
''' whenever either option changes and read through ChargeType.
''' </summary>
Friend Class frmDebitCredit_pop

    ''' <summary>
    ''' Stays "D" unless the credit option gets checked.
    ''' </summary>
    Private m_strChargeType As String = "D"

    Private Sub opt_debit_CheckedChanged(ByVal sender As Object, _
                                         ByVal e As System.EventArgs) _
                                     Handles opt_debit.CheckedChanged, opt_credit.CheckedChanged

        ' Both buttons share this handler, so it checks the buttons' states rather than the
        ' sender.
        If Me.opt_debit.Checked = True Then
            m_strChargeType = "D"
        ElseIf Me.opt_credit.Checked = True Then
            m_strChargeType = "C"
        End If

    End Sub


    Friend ReadOnly Property ChargeType() As String
        Get
            Return m_strChargeType
        End Get
    End Property


    Private Sub frmDebitCredit_pop_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Text = "Debit/Credit Option"
        Me.opt_credit.Text = "Credit Card"
        Me.opt_debit.Text = "Debit Card"
        Me.cmd_ok.Text = "O&K"
    End Sub


End Class
