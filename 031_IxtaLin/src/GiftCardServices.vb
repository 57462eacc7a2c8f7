Option Compare Text
Imports System.Windows.Forms

''' <summary>
''' Queues gift card requests for the configured location and register and shows the related
''' dialogs. Every request carries a fixed provider and a transaction number taken from the current
''' tick count.
''' </summary>
Public Module GiftCardServices

    ''' <summary>
    ''' Opens the gift card dialog filled with the given card and amount. The change is queued only
    ''' when the cashier confirms with OK, and the dialog is disposed whether or not the cashier
    ''' confirmed.
    ''' </summary>
    Public Sub QueueGiftCardModifyPurchase(ByVal cardNumber As String, ByVal amount As Integer)
        ' Prompt for card number and amount
        Dim DialogWin As frmPurchaseGiftCardInput

        'Prompt for values
        DialogWin = frmPurchaseGiftCardInput.EditGiftCardDetails(cardNumber, amount)

        'Wait for dialog result
        If DialogWin.DialogResult = DialogResult.OK Then
            ' The Boolean result is ignored; the service reply is already shown in a message box.
            QueuePurchaseModifyGiftCard(DialogWin.CardNumber, DialogWin.Amount)
        End If

        'Cleanup
        DialogWin.Dispose()

    End Sub

    ''' <summary>
    ''' A purchase is refused while a redemption is pending. A pending redemption shows as a
    ''' non-blank card number in the queried reply.
    ''' </summary>
    Public Sub QueueGiftCardPurchase()
        ' Prompt for card number and amount
        Dim DialogWin As frmPurchaseGiftCardInput

        'Check for pending redemption
        If Not StringClassExtension.IsNullOrWhiteSpace(QueryQueuedGiftCardRedemption.CardNumber) Then
            MsgBox("A Gift Card redemption is pending.  This must be completed or cancelled before purchasing another Gift Card", MsgBoxStyle.OkOnly, "Incomplete")
            Exit Sub
        End If

        'Prompt for values
        DialogWin = frmPurchaseGiftCardInput.GetGiftCardDetails

        'Wait for dialog result
        If DialogWin.DialogResult = DialogResult.OK Then
            ' Exceptions from queuing are discarded, so the cashier sees only the reply message
            ' box, if the request got that far.
            Try
                QueuePurchaseGiftCard(DialogWin.CardNumber, DialogWin.Amount)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Queues a redemption to be applied to the next purchase. It is refused while any purchase is
    ''' queued, so a purchase and a redemption are never pending together.
    ''' </summary>
    Public Sub QueueGiftCardRedeem()
        ' Prompt for card number and amount
        Dim DialogWin As frmRedeemGiftCardInput
        Dim _GiftCard As GiftCard
        Dim _amount As Double

        'Check for pending purchase
        If QueryQueuedGiftCardPurchase.GiftCards.Count > 0 Then
            MsgBox("A Gift Card purchase is pending.  This must be completed or cancelled before purchasing another Gift Card", MsgBoxStyle.OkOnly, "Incomplete")
            Exit Sub
        End If

        'Prompt for card to be redeemed
        DialogWin = frmRedeemGiftCardInput.GetGiftCardDetails

        'Wait for dialog result
        If DialogWin.DialogResult = DialogResult.OK Then
            _GiftCard = New GiftCard
            _GiftCard.CardNumber = DialogWin.CardNumber
            Try
                ' The amount is in hundredths: 2550 is shown as 25.50 by the N2 format.
                _amount = Convert.ToDouble(DialogWin.Amount) / 100
                ' The confirmation appears only when the service replied with code 0, after the
                ' service's own reply has been shown.
                If QueueRedeemGiftCard(DialogWin.CardNumber, DialogWin.Amount) Then
                    MsgBox(String.Format("Gift Card {0} will be applied to the next purchase up to a maximum amount of {1}", DialogWin.CardNumber, _amount.ToString("N2")))
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Refuses to start while either a redemption or a purchase is queued. The redemption is
    ''' checked first, so when both are pending only that message appears.
    ''' </summary>
    Public Sub QueueGiftCardRefund()
        ' Prompt for card number and amount
        Dim DialogWin As frmPurchaseGiftCardInput

        'Check for pending redemption
        If Not StringClassExtension.IsNullOrWhiteSpace(QueryQueuedGiftCardRedemption.CardNumber) Then
            MsgBox("A Gift Card redemption is pending.  This must be completed or cancelled before purchasing another Gift Card", MsgBoxStyle.OkOnly, "Incomplete")
            Exit Sub
        End If

        'Check for pending purchase
        If QueryQueuedGiftCardPurchase.GiftCards.Count > 0 Then
            MsgBox("A Gift Card purchase is pending.  This must be completed or cancelled before purchasing another Gift Card", MsgBoxStyle.OkOnly, "Incomplete")
            Exit Sub
        End If


        'Prompt for values
        DialogWin = frmPurchaseGiftCardInput.GetGiftCardDetails

        'Wait for dialog result
        If DialogWin.DialogResult = DialogResult.OK Then
            Try
                QueuePurchaseGiftCard(DialogWin.CardNumber, DialogWin.Amount)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Show dialog with pending items.  These items can be purchased or redeemed 
    ''' this window corresponds to the Void Dialog and purchases are voided by cancelling them, 
    ''' redemptions are benign until purchased hence the cancel button will remove any pending
    ''' redemptions that took place in this dialog.
    ''' </summary>
    ''' <param name="owner">parent of this window to ensure it gets placed/displayed correctly</param>
    ''' <remarks>Gift Cards do not have a settlement utility in PayLinql 4 
    ''' (the previous ver), once they have been purchased or redeemed
    ''' they are vulnerable to network outages or other errors
    ''' This dialog is intentionally small as it should be out of the way until
    ''' there is a network or communication error and the pending transaction(s)
    ''' necessitate being viewed.  Normally the pending transactions will be committed
    ''' once communication is restored</remarks>
    Public Sub ShowPendingTransactions(Optional ByVal owner As Form = Nothing)
        Dim f As New frmQueuedGiftCardTransactions
        ' Owner is set before ShowDialog so the dialog is placed relative to the calling form. A
        ' Nothing owner is allowed.
        f.Owner = owner
        f.ShowDialog()
    End Sub


    ''' <summary>
    ''' Simple "AskCashier" dialog with queue options
    ''' </summary>
    ''' <param name="owner">parent of this window to ensure it gets placed/displayed correctly</param>
    Public Sub ShowQueueOptions(Optional ByVal owner As Form = Nothing)
        Dim f As New frmGiftCardOptions
        f.Owner = owner
        f.ShowDialog()
    End Sub


    ''' <summary>
    ''' Shows the card balance dialog modally over the optional owner.
    ''' </summary>
    Public Sub ShowQueryCardBalance(Optional ByVal owner As Form = Nothing)
        Dim f As New frmQueryCardBalance
        f.Owner = owner
        f.ShowDialog()
    End Sub

    Public Sub VIPAddReward()
        Dim _paylinq As New clsIxtaLin
        Dim _transactionNumber As Integer
        ' Keeps the tick digits after the tenth so the number fits an Integer: an 18-digit tick
        ' count leaves 8 digits, at most 99,999,999.
        _transactionNumber = Convert.ToInt32(DateTime.Now.Ticks.ToString.Substring(10))
        ' No card number or amount is supplied here: the card is empty and the amount is 0.
        _paylinq.VIPCardFund(String.Empty, _
                             GlobalProperties.Location, _
                             GlobalProperties.Register, _
                             _transactionNumber, 0, "", "", "Pretax Sale Amount")

        ' Code 0 means success. CardBalance is in hundredths, so 1234 is shown as 12.34.
        If _paylinq.TransRespCode = "0" Then
            'Success
            MsgBox(String.Format("VIP Rewards added.  New balance {0}", (Convert.ToDouble(_paylinq.CardBalance) / 100).ToString("N2")), , "VIP Rewards")
        Else
            'Failure
            MsgBox(String.Format("VIP Rewards could not be added ({0})", _paylinq.TransRespMsg), , "VIP Rewards")
        End If
    End Sub

    Public Sub VIPSubtractReward()
        Dim _paylinq As New clsIxtaLin
        Dim _transactionNumber As Integer
        ' Same Integer-sized transaction number as in VIPAddReward.
        _transactionNumber = Convert.ToInt32(DateTime.Now.Ticks.ToString.Substring(10))
        _paylinq.VIPCardRedeem(String.Empty, _
                                GlobalProperties.Location, _
                                GlobalProperties.Register, _
                                _transactionNumber, 0, "", "", "Pretax Sale Amount")
        If _paylinq.TransRespCode = "0" Then
            'Success
            MsgBox(String.Format("VIP Rewards subtracted.  New balance {0}", (Convert.ToDouble(_paylinq.CardBalance) / 100).ToString("N2")), , "VIP Rewards")
        Else
            'Failure
            MsgBox(String.Format("VIP Rewards could not be subtracted ({0})", _paylinq.TransRespMsg), , "VIP Rewards")
        End If
    End Sub

#Region "Gift Card IxtaLin Transactions"

    ''' <summary>
    ''' Uses the location and register from GlobalProperties, as does every parameterless overload
    ''' below.
    ''' </summary>
    Public Function QueueCancelGiftCardRedemption() As Boolean
        Return QueueCancelGiftCardRedemption(GlobalProperties.Location, GlobalProperties.Register)
    End Function

    ''' <summary>
    ''' Cancels a queued redemption. Returns True only when the request is sent and the service
    ''' replies with code 0. Any reply, success or failure, is first shown to the cashier.
    ''' </summary>
    Public Function QueueCancelGiftCardRedemption( _
                                                   ByVal location As String, _
                                                   ByVal register As String) As Boolean

        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "77" 'Action Type
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString

        Dim _paylinq As New clsIxtaLin

        ' When SendRequest returns False, no message is shown and False is returned.
        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            MsgBox(_paylinq.TransRespMsg, MsgBoxStyle.OkOnly, "Complete")
            If _paylinq.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueueCancelGiftCardPurchase() As Boolean
        Return QueueCancelGiftCardPurchase(GlobalProperties.Location, GlobalProperties.Register)
    End Function

    ''' <summary>
    ''' Cancels a queued purchase. Follows the same return and message rules as
    ''' QueueCancelGiftCardRedemption.
    ''' </summary>
    Public Function QueueCancelGiftCardPurchase( _
                                                ByVal location As String, _
                                                ByVal register As String) As Boolean


        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "72" 'Action Type
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString

        Dim _paylinq As New clsIxtaLin

        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            MsgBox(_paylinq.TransRespMsg, MsgBoxStyle.OkOnly, "Complete")
            If _paylinq.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueuePurchaseGiftCard( _
                                           ByVal cardNumber As String, _
                                           ByVal amount As Double) As Boolean

        Return QueuePurchaseGiftCard(GlobalProperties.Location, GlobalProperties.Register, cardNumber, amount)
    End Function

    ''' <summary>
    ''' Queues a new gift card purchase for the card and amount. The amount is sent through
    ''' Double.ToString, which follows the current culture.
    ''' </summary>
    Public Function QueuePurchaseGiftCard( _
                                                ByVal location As String, _
                                                ByVal register As String, _
                                                ByVal cardNumber As String, _
                                                ByVal amount As Double) As Boolean

        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "10" 'Util type
        _transRequest.ActionType = "00" 'Action Type
        _transRequest.IsQueued = True
        ' Amounts are in hundredths, so 2550 stands for 25.50.
        _transRequest.Amount = amount.ToString()
        _transRequest.CardNumber = cardNumber
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _paylinq As New clsIxtaLin

        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            MsgBox(_paylinq.TransRespMsg, MsgBoxStyle.OkOnly, "Complete")
            If _paylinq.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueuePurchaseModifyGiftCard( _
                                           ByVal cardNumber As String, _
                                           ByVal amount As Double) As Boolean

        Return QueuePurchaseModifyGiftCard(GlobalProperties.Location, GlobalProperties.Register, cardNumber, amount)
    End Function


    ''' <summary>
    ''' Changes the card number or amount of the queued purchase. Returns True only on reply code 0.
    ''' </summary>
    Public Function QueuePurchaseModifyGiftCard( _
                                        ByVal location As String, _
                                        ByVal register As String, _
                                        ByVal cardNumber As String, _
                                        ByVal amount As Double) As Boolean
        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "74" 'Action Type
        _transRequest.Amount = amount.ToString()
        _transRequest.CardNumber = cardNumber
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _paylinq As New clsIxtaLin

        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            MsgBox(_paylinq.TransRespMsg, MsgBoxStyle.OkOnly, "Complete")
            If _paylinq.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueueRedeemGiftCard( _
                                        ByVal cardNumber As String, _
                                        ByVal amount As Double) As Boolean
        Return QueueRedeemGiftCard(GlobalProperties.Location, GlobalProperties.Register, cardNumber, amount)
    End Function

    ''' <summary>
    ''' Queues a redemption for the next purchase. The amount is the most that may be taken from the
    ''' card, in hundredths.
    ''' </summary>
    Public Function QueueRedeemGiftCard(
                                        ByVal location As String, _
                                        ByVal register As String, _
                                        ByVal cardNumber As String, _
                                        ByVal amount As Double) As Boolean

        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "10" 'Util type
        _transRequest.ActionType = "10" 'Action Type
        _transRequest.Amount = amount.ToString()
        _transRequest.IsQueued = True
        _transRequest.CardNumber = cardNumber
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _paylinq As New clsIxtaLin

        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            MsgBox(_paylinq.TransRespMsg, MsgBoxStyle.OkOnly, "Complete")
            If _paylinq.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueueRedeemRemoveGiftCard( _
                                        ByVal cardNumber As String, _
                                        ByVal amount As Double) As Boolean
        Return QueueRedeemRemoveGiftCard(GlobalProperties.Location, GlobalProperties.Register, cardNumber, amount)
    End Function

    ''' <summary>
    ''' Removes a card from the queued redemption. Unlike the calls above, it shows no message box,
    ''' so the caller must report the outcome.
    ''' </summary>
    Public Function QueueRedeemRemoveGiftCard( _
                                ByVal location As String, _
                                ByVal register As String, _
                                ByVal cardNumber As String, _
                                ByVal amount As Double) As Boolean

        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "73" 'Action Type
        _transRequest.Amount = amount.ToString()
        _transRequest.CardNumber = cardNumber
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _PaylinQ As New clsIxtaLin

        If _PaylinQ.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            If _PaylinQ.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If

        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueuePurchaseRemoveGiftCard( _
                                       ByVal cardNumber As String, _
                                       ByVal amount As Double) As Boolean
        Return QueuePurchaseRemoveGiftCard(GlobalProperties.Location, GlobalProperties.Register, cardNumber, amount)
    End Function

    ''' <summary>
    ''' Removes a card from the queued purchase without showing a message box.
    ''' </summary>
    Public Function QueuePurchaseRemoveGiftCard( _
                                ByVal location As String, _
                                ByVal register As String, _
                                ByVal cardNumber As String, _
                                ByVal amount As Double) As Boolean

        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "73" 'Action Type
        _transRequest.Amount = amount.ToString()
        _transRequest.CardNumber = cardNumber
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _PaylinQ As New clsIxtaLin

        If _PaylinQ.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            If _PaylinQ.TransRespCode = "0" Then
                Return True
            Else
                Return False
            End If

        Else
            'Invalid request
            Return False
        End If
    End Function

    Public Function QueryQueuedGiftCardPurchase( _
                                               Optional ByVal ServerIP As String = "127.0.0.1", _
                                               Optional ByVal ServerPort As Integer = 32000 _
                                               ) As GiftCardPurchase
        Return QueryQueuedGiftCardPurchase(GlobalProperties.Location, GlobalProperties.Register, ServerIP, ServerPort)
    End Function

    Public Function QueryQueuedGiftCardPurchase( _
                                                ByVal location As String, _
                                                ByVal register As String, _
                                                Optional ByVal ServerIP As String = "127.0.0.1", _
                                                Optional ByVal ServerPort As Integer = 32000 _
                                                ) As GiftCardPurchase
        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "76" 'Action Type
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _paylinq As New clsIxtaLin(ServerIP, ServerPort)

        ' Returns Nothing when SendRequest returns False, so callers must allow for a missing
        ' result.
        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            Dim response As New GiftCardPurchase

            ' The reply message carries the queued purchase as XML. A parse failure is discarded
            ' and the freshly constructed object is returned; the reply code is not checked.
            Try
                response.Xml = _paylinq.TransRespMsg
            Catch ex As Exception

            End Try

            Return response
        Else
            'Invalid request
            Return Nothing
        End If
    End Function

    Public Function QueryQueuedGiftCardRedemption( _
                                               Optional ByVal ServerIP As String = "127.0.0.1", _
                                               Optional ByVal ServerPort As Integer = 32000 _
                                               ) As GiftCard
        Return QueryQueuedGiftCardRedemption(GlobalProperties.Location, GlobalProperties.Register, ServerIP, ServerPort)
    End Function

    Public Function QueryQueuedGiftCardRedemption( _
                                                ByVal location As String, _
                                                ByVal register As String, _
                                                Optional ByVal ServerIP As String = "127.0.0.1", _
                                                Optional ByVal ServerPort As Integer = 32000 _
                                                ) As GiftCard
        Dim _transRequest As New clsTransRequest
        _transRequest.RequestType = "98" 'Util type
        _transRequest.ActionType = "75" 'Action Type
        'Set the location
        _transRequest.Location = location.ToUpper
        'Set the provider
        _transRequest.Provider = "PTREE"
        'Set register
        _transRequest.Register = register.ToUpper()
        'Set the transaction number
        _transRequest.TransactionNumber = DateTime.Now.Ticks.ToString()

        Dim _paylinq As New clsIxtaLin(ServerIP, ServerPort)

        If _paylinq.SendRequest(_transRequest.Xml, 30000, False) Then
            'Valid request
            Dim response As New GiftCard

            ' Same handling as the purchase query: the reply message is parsed as XML, a parse
            ' failure is discarded and the reply code is not checked.
            Try
                response.Xml = _paylinq.TransRespMsg
            Catch ex As Exception

            End Try

            Return response
        Else
            'Invalid request
            Return Nothing
        End If
    End Function

#End Region


End Module
