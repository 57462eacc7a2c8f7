''' <summary>
''' Shows the gift card transactions waiting in a queue and lets the user change or remove them.
''' RefreshQueuedTransactions asks GiftCardServices for a queued purchase first and a queued
''' redemption second, loads the cards into a data table behind the grid, and sets two flags. Those
''' flags decide which queue a removal is sent to. Each change or removal is passed to
''' GiftCardServices and followed by a full reload of the grid.
''' </summary>
Public Class frmQueuedGiftCardTransactions

#Region "PROPERTY(IES)"

	''' <summary>
	''' Assigning this property fills the grid through LoadGiftCards, so assigning an empty list
	''' clears it.
	''' </summary>
	Private WriteOnly Property GiftCards As List(Of GiftCard)
		Set(value As List(Of GiftCard))
			LoadGiftCards(value)
		End Set
	End Property

#End Region

#Region "CONSTRUCTOR"

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.dataGridView_GiftCards.AutoGenerateColumns = False
		RefreshQueuedTransactions()
		SubscribeEvents()

	End Sub

#End Region

#Region "METHOD(S)"


	''' <summary>
	''' Column 0 gets the card number and column 1 the amount divided by 100, so an amount of 1250
	''' is shown as 12.5.
	''' </summary>
	Private Sub LoadGiftCards(giftCards As List(Of GiftCard))
		Me.dataTable_PendingTransactions.Clear()
		For Each card As GiftCard In giftCards
			Dim row As DataRow = Me.dataTable_PendingTransactions.NewRow
			row.Item(0) = card.CardNumber
			row.Item(1) = (Convert.ToDouble(card.Amount) / 100)
			Me.dataTable_PendingTransactions.Rows.Add(row)
		Next
	End Sub

    ''' <summary>
    ''' Set only by RefreshQueuedTransactions, and at most one of the two is true after it runs.
    ''' RemoveSelectedGiftCard reads them to pick the queue.
    ''' </summary>
    Private _haveQueuedPurchases As Boolean = False
    Private _haveQueuedRedemptions As Boolean = False

    Private Sub ModifySelectedGiftCard()

        If Me.dataGridView_GiftCards.SelectedRows.Count = 0 Then
            Exit Sub
        Else
            Dim myGiftCard As New GiftCard
            myGiftCard.CardNumber = CType(Me.dataGridView_GiftCards.SelectedRows(0).Cells.Item(0).Value, String)
            ' The grid value is multiplied by 100 to undo the display scaling, so an edited 12.5
            ' is sent as 1250.
            myGiftCard.Amount = (Me.dataGridView_GiftCards.SelectedRows(0).Cells.Item(1).Value * 100)
            GiftCardServices.QueueGiftCardModifyPurchase(myGiftCard.CardNumber, myGiftCard.Amount)
            RefreshQueuedTransactions()
        End If

    End Sub

    ''' <summary>
    ''' Both flags and the grid are reset before querying. A queued purchase with at least one card
    ''' takes precedence, and the redemption query then never runs.
    ''' </summary>
    Private Sub RefreshQueuedTransactions()

        Dim giftCardQueued As Object = Nothing
        Me.GiftCards = New List(Of GiftCard)
        Me.label_Caption.Text = "No Pending Transactions"
        _haveQueuedPurchases = False
        _haveQueuedRedemptions = False

        giftCardQueued = GiftCardServices.QueryQueuedGiftCardPurchase("127.0.0.1", 32000)
        If Not IsNothing(giftCardQueued) Then
            If CType(giftCardQueued, GiftCardPurchase).GiftCards.Count > 0 Then
                Me.GiftCards = CType(giftCardQueued, GiftCardPurchase).GiftCards
                Me.label_Caption.Text = "Pending Gift Card Sales / Refunds"
                Me.panel_CardOptions.Visible = True
                Me.button_ModifyGiftCard.Visible = True
                _haveQueuedPurchases = True
                Exit Sub
            End If
        End If

        giftCardQueued = GiftCardServices.QueryQueuedGiftCardRedemption("127.0.0.1", 32000)
        If Not IsNothing(giftCardQueued) Then
            ' A redemption counts only when its card number is not blank. The single card is
            ' wrapped in a list so the same grid loader can be used.
            If Not StringClassExtension.IsNullOrWhiteSpace(CStr(giftCardQueued.CardNumber)) Then
                Me.GiftCards = New List(Of GiftCard)({CType(giftCardQueued, GiftCard)})
                Me.label_Caption.Text = "Pending Gift Card Redemption"
                Me.panel_CardOptions.Visible = True
                Me.button_ModifyGiftCard.Visible = False
                _haveQueuedRedemptions = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub RemoveSelectedGiftCard()

        If Me.dataGridView_GiftCards.SelectedRows.Count = 0 Then
            Exit Sub
        End If

        Dim myGiftCard As New GiftCard

        myGiftCard.CardNumber = CType(Me.dataGridView_GiftCards.SelectedRows(0).Cells.Item(0).Value, String)
        myGiftCard.Amount = (Me.dataGridView_GiftCards.SelectedRows(0).Cells.Item(1).Value * 100)

        ' If the user answers No, nothing is queued, but the grid is still reloaded below.
        If MsgBoxResult.Yes = MsgBox(String.Format("Remove Gift Card {0}?", myGiftCard.CardNumber), MsgBoxStyle.YesNo, "Confirm") Then
            If _haveQueuedPurchases Then
                GiftCardServices.QueuePurchaseRemoveGiftCard(myGiftCard.CardNumber, myGiftCard.Amount)
            End If
            If _haveQueuedRedemptions Then
                GiftCardServices.QueueRedeemRemoveGiftCard(myGiftCard.CardNumber, myGiftCard.Amount)
            End If
        End If

        myGiftCard = Nothing
        RefreshQueuedTransactions()
    End Sub

    Private Sub SubscribeEvents()

        ' Handlers with no parameters are allowed here by relaxed delegate conversion, so the
        ' Click arguments are dropped.
        AddHandler Me.button_ModifyGiftCard.Click, Sub()
                                                       Me.ModifySelectedGiftCard()
                                                   End Sub

        AddHandler Me.button_RemoveGiftCard.Click, Sub()
                                                       Me.RemoveSelectedGiftCard()
                                                   End Sub

        AddHandler Me.button_Close.Click, Sub(sender As System.Object, eventargs As System.EventArgs)
                                              Me.Close()
                                          End Sub
    End Sub

#End Region

End Class
