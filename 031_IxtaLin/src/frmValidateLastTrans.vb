' Shows a dialog with the last transaction reported by TransactionServices. When that
' transaction's result contains "incomplete", it also shows the last terminal transaction for the
' current location and register, along with a void button. Voiding asks for confirmation and calls
' TransactionServices.VoidLastTerminalTransaction with the terminal transaction's location,
' register and auth code. It then reports the outcome and reloads both summaries.
Imports System.Windows.Forms
Public Class frmValidateLastTrans
  Private _transactionDetail_Renvolia As TransactionDetail = Nothing
  ''' <summary>
  ''' Set only when the last transaction is incomplete. Otherwise it keeps whatever was last loaded,
  ''' but the void button that reads it is hidden then.
  ''' </summary>
  Private _transactionDetail_Terminal As TransactionDetail = Nothing

  Public Sub New()

    ' This call is required by the designer.
    Me.InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    Me.LoadLastTransactionDetail()
    ' Subscribed once here; the reload after a void calls LoadLastTransactionDetail alone, so the
    ' handler is not attached twice.
    Me.SubscribeEvents()
  End Sub

  Public Shared Sub ValidateLastTransaction(Optional ByVal owner As Object = Nothing)
    With New frmValidateLastTrans
      If Not owner Is Nothing Then
        ' DirectCast throws if owner is not a Form.
        .Owner = DirectCast(owner, Form)
      End If
      .ShowDialog()
      ' A form shown with ShowDialog is hidden, not disposed, when closed, so it is disposed here.
      .Dispose()
    End With
  End Sub

  Private Function GetTransactionSummaryText(ByVal transactionDetail As TransactionDetail) As String
    Dim s As String = String.Empty
    s += ("Date:".PadRight(15) & transactionDetail.TransDate & vbCrLf)
    s += ("Time:".PadRight(15) & transactionDetail.TransTime & vbCrLf)
    s += ("Trans Type:".PadRight(15) & transactionDetail.TransType & vbCrLf)
    ' A positive amount is taken as hundredths, so 1250 shows as 12.50. Zero or negative amounts
    ' are formatted undivided, so -500 shows as -500.00.
    s += ("Amount:".PadRight(15) + IIf(transactionDetail.Amount > 0, (Convert.ToDouble(transactionDetail.Amount) / 100).ToString("N2"), transactionDetail.Amount.ToString("N2")) + vbCrLf)
    s += ("Result:".PadRight(15) & transactionDetail.Result & vbCrLf)
    s += ("Card Type:".PadRight(15) & transactionDetail.CardType & vbCrLf)
    s += ("Card Number:".PadRight(15) & transactionDetail.CardNumber & vbCrLf)
    s += ("Auth Code:".PadRight(15) & transactionDetail.AuthCode & vbCrLf)
    Return s
  End Function

  Private Sub LoadLastTransactionDetail()
    Me._transactionDetail_Renvolia = New TransactionDetail(TransactionServices.GetLastRenvoliaTransaction)
    textBox_LastTransaction_Renvolia.Text = Me.GetTransactionSummaryText(Me._transactionDetail_Renvolia)
    ' Case-insensitive substring match, so "Incomplete" anywhere in the result text triggers the
    ' terminal lookup.
    If Me._transactionDetail_Renvolia.Result.IndexOf("incomplete", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
      'transaction may not have completed on the terminal so lets give the user a chance to void the transaction
      Me._transactionDetail_Terminal = New TransactionDetail(TerminalServices.GetLastTerminalTransactionForLocationRegister(GlobalProperties.Location, GlobalProperties.Register))
      Me.textBox_LastTransaction_Terminal.Text = Me.GetTransactionSummaryText(Me._transactionDetail_Terminal)
      Me.panel_LastTransaction_Terminal.Visible = True
      Me.button_VoidTrans.Visible = True
    Else
      'no need to worry about terminal
      Me.panel_LastTransaction_Terminal.Visible = False
      Me.button_VoidTrans.Visible = False
    End If
    ' Clears the selection and puts the caret at the start so the summaries are not shown
    ' highlighted.
    Me.textBox_LastTransaction_Renvolia.Select(0, 0)
    Me.textBox_LastTransaction_Terminal.Select(0, 0)
  End Sub

  Private Sub SubscribeEvents()
    AddHandler Me.button_VoidTrans.Click, Sub() VoidLastTerminalTransaction()
  End Sub

  Private Sub VoidLastTerminalTransaction()
    ' DefaultButton2 makes No the default, so pressing Enter does not void.
    If (MsgBoxResult.Yes = MsgBox("Would you like to Void the last transaction completed at the payment terminal?  This cannot be undone", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Confirm")) Then
      If TransactionServices.VoidLastTerminalTransaction(Me._transactionDetail_Terminal.Location, Me._transactionDetail_Terminal.Register, Me._transactionDetail_Terminal.AuthCode) Then
        MsgBox("Transaction successfully Voided")
      Else
        MsgBox("Transaction could not be Voided")
      End If
      ' The wait cursor covers the reload, which queries both services again.
      Me.Cursor = Cursors.WaitCursor
      Me.LoadLastTransactionDetail()
      Me.Cursor = Cursors.Default
    End If
  End Sub

End Class
