Imports System.Windows.Forms

''' <summary>
''' The POS-side jobs of clsIxtaLin and the controllers, against the service of a fresh
''' installation (ServiceFixture). The installation holds no licence, so credit/debit, gift and
''' loyalty requests come back refused; the tests check that refusal reaches the POS as the service
''' gave it.
''' </summary>
<Collection("service")>
Public Class IxtaLinJobsTests
    Private Shared ReadOnly Host As String = "127.0.0.1"

    Private Shared Function NewPos() As clsIxtaLin
        ' Each test builds its own instance, so the response properties it reads come from its own
        ' calls.
        Return New clsIxtaLin(Host, ServiceFixture.Port)
    End Function

    <Fact>
    Public Sub CreditDebitJobsReachTheServiceAndCarryItsRefusal()
        Dim pos As clsIxtaLin = NewPos()
        ' provider list 99/00 and timeout 99/04 come first, then 00/00
        pos.CRDBPurchase("1", "L1", "R1", 1001, 1250)
        ' The code "2" and its verbiage are what the service answers without a licence, passed
        ' through unchanged.
        Assert.Equal("2", pos.TransRespCode)
        Assert.Equal("Request not supported", pos.TransVerbiage)
        ' Even a refused purchase is given a transaction id, and the void below reuses it.
        Assert.NotEqual("", pos.PAYLinqTransId)
        Dim purchaseId As String = pos.PAYLinqTransId

        pos.CRDBRefund("1", "L1", "R1", "1002", 500)
        Assert.Equal("2", pos.TransRespCode)
        ' The refund gets an id different from the purchase's, so each request is recorded
        ' separately.
        Assert.NotEqual(purchaseId, pos.PAYLinqTransId)

        ' the look-up 00/22 is refused, so no void 00/30 follows
        pos.CRDBVoid("1", "L1", "R1", 1003, purchaseId, 1250)
        Assert.Equal("2", pos.TransRespCode)

        ' With AllTerminal True, both batch-close calls meet the same refusal.
        pos.CRDBCloseCurrentBatch(True)
        Assert.Equal("2", pos.TransRespCode)
        pos.CRDBAutoCloseCurrentBatch(True)
        Assert.Equal("2", pos.TransRespCode)
    End Sub

    <Fact>
    Public Sub CreditDebitWithoutTheServiceSaysItIsNotRunning()
        ' Port 0 makes the system pick a free port; stopping the listener at once leaves a port
        ' where nothing listens, so the connection is refused.
        Dim probe As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim closedPort As Integer = CType(probe.LocalEndpoint, System.Net.IPEndPoint).Port
        probe.Stop()

        Dim pos As New clsIxtaLin(Host, closedPort)
        pos.CRDBPurchase("1", "L1", "R1", 1004, 1250)
        ' When nothing answers, the response code stays empty rather than "2", and only the
        ' verbiage tells why.
        Assert.Equal("", pos.TransRespCode)
        Assert.Equal("Renvolia service is not running or no Credit/Debit provider enabled", pos.TransVerbiage)
    End Sub

    <Fact>
    Public Sub GiftLoyaltyAndVipJobsCarryTheRefusal()
        Dim pos As clsIxtaLin = NewPos()
        ' no gift provider is enabled without a licence: the fund stops after the provider list
        pos.GiftCardFund("1", "L1", "R1", 2001, 2500, "PTREE", "6000123412341234")
        ' The code is "4", not the service's "2": the job ends on the empty provider list before
        ' any fund request is sent.
        Assert.Equal("4", pos.TransRespCode)
        Assert.Equal("No gift provider available", pos.TransVerbiage)
        pos.GiftCardRedeem("1", "L1", "R1", 2002, 1000, "PTREE", "6000123412341234")
        ' Redeem stops at the same point with the same verbiage.
        Assert.Equal("No gift provider available", pos.TransVerbiage)

        pos.GiftCardBalance("PTREE", "6000123412341234")
        ' Unlike fund and redeem, these calls end in the service's refusal code "2".
        Assert.Equal("2", pos.TransRespCode)
        pos.GiftCardVoid("1", "L1", "R1", 2003, "123", 1000)
        Assert.Equal("2", pos.TransRespCode)
        pos.LoyaltyCardBalance("PTREE", "5000")
        Assert.Equal("2", pos.TransRespCode)
        pos.LoyaltyTransVoid("1", "L1", "R1", 3003, "123", 100)
        Assert.Equal("2", pos.TransRespCode)
        ' VIP: last amount 00/57, then the balance 10/20, refused
        pos.VIPCardRedeem("1", "L1", "R1", 4002, 1000, "PTREE", "29001")
        Assert.Equal("2", pos.TransRespCode)
    End Sub

    ''' <summary>The requests that the service logged as received (its COMM log) while a job ran.</summary>
    Private Shared Function ReceivedDuring(ByVal job As Action) As String()
        ' The service writes one COMM log a day, named by date; start is its length before the
        ' job, so only lines appended during the job are read.
        Dim log As String = Path.Combine(ServiceFixture.InstallDir, "Log", "COMM_" & Date.Now.ToString("yyyy-MM-dd") & ".log")
        ' A log that does not exist yet counts as length 0, so everything in it is new.
        Dim start As Long = If(File.Exists(log), New FileInfo(log).Length, 0)
        job()
        ' FileShare.ReadWrite lets the file be opened while the service still has it open for
        ' writing.
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            reader.BaseStream.Seek(start, SeekOrigin.Begin)
            ' Only lines holding "ProcessMessage : " are received requests; each is cut to begin
            ' at its <TRANS> tag, so the assertions compare bare messages.
            Return reader.ReadToEnd().Split(ControlChars.Lf).Where(Function(l) l.Contains("ProcessMessage : ")).Select(Function(l) l.Substring(l.IndexOf("<TRANS>")).Trim()).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub LoyaltyInquiryAsksTheBalanceOfTheCardGiven()
        Dim pos As clsIxtaLin = NewPos()
        Dim received As String() = ReceivedDuring(Sub() pos.LoyaltyCardInquiry("PTREE", "5002"))
        ' A loyalty inquiry goes out as REQUEST_TYPE 20 with ACTION_TYPE 20, carrying exactly the
        ' provider and card passed.
        Assert.Contains("<TRANS><REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE><PROVIDER>PTREE</PROVIDER><CARD_NO>5002</CARD_NO></TRANS>", received)
        Assert.Equal("2", pos.TransRespCode)
        Assert.Equal("Request not supported", pos.TransVerbiage)
    End Sub

    <Fact>
    Public Sub GiftVoidEnteredInItsDialogKeepsTheCents()
        Dim pos As clsIxtaLin = NewPos()
        Using answers As New DialogAnswerer(DialogResult.OK)
            ' Fill acts only on the gift void dialog; it types both ids and the amount, then
            ' presses Void.
            answers.Fill = Sub(f)
                               If TypeOf f Is frmVoidGiftTrans Then
                                   f.Controls.Find("textbox_POSTransId", True)(0).Text = "2006"
                                   f.Controls.Find("textbox_RenvoliaTransId", True)(0).Text = "1234567890123"
                                   ' The amount is typed in dollars: "12.34" must arrive as AMOUNT
                                   ' 1234, cents kept, not truncated to 12 or 1200.
                                   f.Controls.Find("textBox_Amount", True)(0).Text = "12.34"
                                   CType(f.Controls.Find("button_Void", True)(0), Button).PerformClick()
                               End If
                           End Sub
            ' neither id passed: the cashier enters both and the amount
            Dim received As String() = ReceivedDuring(Sub() pos.GiftCardVoid("1", "L1", "R1", 0, "", 0))
            ' The typed ids go out as TRANS_ID_TO_VOID and REQ_TRANS_ID, next to the cashier,
            ' location and register passed to the call.
            Assert.Contains("<TRANS><REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>30</ACTION_TYPE><TRANS_ID_TO_VOID>1234567890123</TRANS_ID_TO_VOID><LOCATION>L1</LOCATION><REGISTER>R1</REGISTER><REQ_TRANS_ID>2006</REQ_TRANS_ID><AMOUNT>1234</AMOUNT><CASHIER>1</CASHIER></TRANS>", received)
        End Using
    End Sub

    ''' <summary>
    ''' Types keys into a box as the keyboard or a keyboard-wedge card reader does: one WM_CHAR each,
    ''' which the form sees first (KeyPreview), then the box.
    ''' </summary>
    Private Shared Sub TypeInto(ByVal box As Control, ByVal keys As String)
        ' WndProc is protected, so it is reached by reflection; &H102 is WM_CHAR.
        Dim wndProc As Reflection.MethodInfo = GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' Focus comes first, so the box is the active control as it would be during real typing.
        box.Focus()
        For Each key As Char In keys
            ' Each character goes as its own message, with the character code as wParam and lParam
            ' zero.
            wndProc.Invoke(box, New Object() {Message.Create(box.Handle, &H102, New IntPtr(AscW(key)), IntPtr.Zero)})
        Next
    End Sub

    ''' <summary>
    ''' Types keys into the named box of the first modal dialog that has it, then gives the dialog
    ''' about three seconds to close on its own before giving it the fallback result.
    ''' </summary>
    Private Shared Function DialogTyping(ByVal box As String, ByVal keys As String, ByVal fallback As Action(Of Form)) As IDisposable
        ' ticks is shared across every dialog that has the box: keys are typed on the first call
        ' only, and the fallback runs on the fifteenth if the dialog is still open.
        Dim ticks As Integer
        Return New DialogAnswerer(DialogResult.None) With {
            .Fill = Sub(f)
                        ' Dialogs without the named box are left untouched by this filler.
                        If f.Controls.Find(box, True).Length > 0 Then
                            ticks += 1
                            ' Typing only once matters, because a second pass would enter the
                            ' digits and the swipe again.
                            If ticks = 1 Then TypeInto(f.Controls.Find(box, True)(0), keys)
                            If ticks = 15 Then fallback(f)
                        End If
                    End Sub}
    End Function

    <Fact>
    Public Sub ACardSwipedAfterTypedDigitsIsTheCardSent()
        Dim pos As clsIxtaLin = NewPos()
        ' the cashier types 12, then swipes instead; without a swipe the dialog waits for OK
        Using DialogTyping("txt_card_no", "12%B5004^VIP/CUSTOMER^4912?", Sub(f) CType(f.Controls.Find("cmd_ok", True)(0), Button).PerformClick())
            Dim received As String() = ReceivedDuring(Sub() pos.LoyaltyCardBalance("PTREE", ""))
            ' The card sent is 5004, the digits between "%B" and the first "^"; the typed "12" is
            ' dropped.
            Assert.Contains("<TRANS><REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE><PROVIDER>PTREE</PROVIDER><CARD_NO>5004</CARD_NO></TRANS>", received)
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyFundSendsTheCardPassedWithoutAPrompt()
        Using answers As New DialogAnswerer(DialogResult.Cancel)
            Dim pos As clsIxtaLin = NewPos()
            ' its balance 20/20 is refused, so the fund 20/00 does not follow
            Dim received As String() = ReceivedDuring(Sub() pos.LoyaltyCardFund("1", "L1", "R1", 3001, 500, "PTREE", "5003"))
            ' Only the balance request is expected, carrying the card passed to the call
            ' unchanged.
            Assert.Contains("<TRANS><REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE><PROVIDER>PTREE</PROVIDER><CARD_NO>5003</CARD_NO></TRANS>", received)
            Assert.Equal("2", pos.TransRespCode)
            ' No caption was recorded, so no dialog was shown and the Cancel answer was never
            ' used.
            Assert.Empty(answers.Captions)
        End Using
    End Sub

    <Fact>
    Public Sub VipRedeemWithAPassedCardNotStartingWith29PromptsForTheCard()
        Dim pos As clsIxtaLin = NewPos()
        Dim received As String() = Nothing
        Dim captions As List(Of String) = Nothing
        ' On a thread of its own, so that a warning repeated without end fails the test, not hangs it.
        Dim job As New Threading.Thread(
            Sub()
                Using answers As New DialogAnswerer(DialogResult.OK)
                    answers.Fill = Sub(f)
                                       Dim cardNo As Control() = f.Controls.Find("txt_card_no", True)
                                       If cardNo.Length > 0 Then
                                           ' The card entered at the prompt starts with 29 and
                                           ' replaces the card passed to the call.
                                           cardNo(0).Text = "2900555566667777"
                                           CType(f.Controls.Find("cmd_ok", True)(0), Button).PerformClick()
                                       End If
                                   End Sub
                    received = ReceivedDuring(Sub() pos.VIPCardRedeem("7", "1", "1", 7105, 500, "PTREE", "6299000011112222"))
                    captions = answers.Captions
                End Using
            End Sub) With {.IsBackground = True}
        job.Start()
        ' Join is bounded at 60 s; if it returns False, the call is still looping through dialogs.
        Assert.True(job.Join(60000), "the call did not return")
        ' the warning once, then the card prompt
        Assert.Equal(2, captions.Count)
        ' The first dialog is the warning, and its caption is "VIP Rewards".
        Assert.Equal("VIP Rewards", captions(0))
        ' (no gift provider is enabled without a licence, so the balance goes with an empty one)
        Assert.Contains("<TRANS><REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE><PROVIDER></PROVIDER><CARD_NO>2900555566667777</CARD_NO></TRANS>", received)
        ' The card passed to the call never reaches the service.
        Assert.DoesNotContain(received, Function(r) r.Contains("6299000011112222"))
        Assert.Equal("2", pos.TransRespCode)
    End Sub

    <Fact>
    Public Sub CancellingTheFirstCashierPromptIsReportedAsACancel()
        ' each job on a fresh instance, the cashier prompt being its first dialog
        Using New DialogAnswerer(DialogResult.Cancel)
            Dim pos As clsIxtaLin = NewPos()
            ' An empty cashier makes the void ask for one; Cancel at that prompt ends the job with
            ' the cancel verbiage.
            pos.CRDBVoid("", "L1", "R1", 1005, "123", 100)
            Assert.Equal("User canceled the process", pos.TransVerbiage)
            pos = NewPos()
            ' The overload that takes a string POS id follows the same path.
            pos.CRDBVoid("", "L1", "R1", "1005", "123", 100)
            Assert.Equal("User canceled the process", pos.TransVerbiage)
            pos = NewPos()
            pos.TableTerminal("")
            ' TableTerminal reports the cancel through TransactionCancel, which is checked here
            ' instead of the verbiage.
            Assert.True(pos.TransactionCancel)
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyRedeemWithAPassedProviderIsSent()
        Dim received As New List(Of String)
        Dim listener As System.Net.Sockets.TcpListener = PosPortStandIn(
            Function(r)
                If r.Contains("<REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE>") Then Return "<TRANS><TransRespCode>0</TransRespCode><TransRespMsg>PTREE|1</TransRespMsg></TRANS>"
                If r.Contains("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>20</ACTION_TYPE>") Then Return "<TRANS><TransRespCode>0</TransRespCode><CardBalance>5000</CardBalance></TRANS>"
                Return "<TRANS><TransRespCode>0</TransRespCode><TransRespMsg>0</TransRespMsg></TRANS>"
            End Function, received)
        Try
            Dim pos As New clsIxtaLin(Host, PortOf(listener))
            ' the amount dialog is answered OK
            Using New DialogAnswerer(DialogResult.OK)
                ' Both provider and card are passed; only the amount dialog appears, and OK
                ' accepts it.
                pos.LoyaltyCardRedeem("1", "L1", "R1", 3005, 1000, "PTREE", "5005")
            End Using
            ' The redeem goes out as 20/10, with the POS id, the amount in cents as passed, and
            ' the provider given.
            Assert.Contains(received, Function(r) r.Contains("<REQUEST_TYPE>20</REQUEST_TYPE><ACTION_TYPE>10</ACTION_TYPE><REQ_TRANS_ID>3005</REQ_TRANS_ID><AMOUNT>1000</AMOUNT><PROVIDER>PTREE</PROVIDER>"))
            Assert.Equal("0", pos.TransRespCode)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TheCheckNumberIsTheOneTheReplyGives()
        ' Every request gets the same reply, which carries its own reqtransid and CheckNumber.
        Dim listener As System.Net.Sockets.TcpListener = PosPortStandIn(Function(r) "<TRANS><TransRespCode>0</TransRespCode><reqtransid>5001</reqtransid><CheckNumber>12</CheckNumber></TRANS>", New List(Of String))
        Try
            Dim pos As New clsIxtaLin(Host, PortOf(listener))
            pos.CommitTrans("5001")
            ' CheckNumber is read from the reply's tag, not derived from the id committed.
            Assert.Equal("12", pos.CheckNumber)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ANegativeAmountIsRefusedBeforeAnythingIsSent()
        Dim pos As clsIxtaLin = NewPos()
        ' A negative amount is refused locally with code "-1"; the empty PAYLinq id shows that no
        ' request reached the service.
        pos.GiftCardFund("1", "L1", "R1", 2004, -500, "PTREE", "6000123412341234")
        Assert.Equal("-1", pos.TransRespCode)
        Assert.Equal("The amount passed is invalid", pos.TransVerbiage)
        Assert.Equal("", pos.PAYLinqTransId)
    End Sub

    <Fact>
    Public Sub TableJobsGetTheServicesAnswer()
        Dim pos As clsIxtaLin = NewPos()
        ' no platform of the fresh installation serves table pay
        pos.TablePurchase("1", "T5", 77, 3000)
        ' The asserts accept any non-success code, since the answer depends on what the service
        ' returns.
        Assert.NotEqual("", pos.TransRespCode)
        Assert.NotEqual("0", pos.TransRespCode)
        Assert.NotEqual("", pos.PAYLinqTransId)
        ' 30/22 (terminals in use) is answered the same way, so no table or terminal is offered
        pos.TableTerminal("1")
        Assert.NotEqual("", pos.TransRespCode)
        Assert.NotEqual("0", pos.TransRespCode)
    End Sub

    <Fact>
    Public Sub UtilityJobs()
        Dim pos As clsIxtaLin = NewPos()
        ' register DLL version 99/02
        pos.Initialize()
        ' Initialize registers the DLL version and succeeds even without a licence.
        Assert.Equal("0", pos.TransRespCode)
        Assert.Equal("Success", pos.TransVerbiage)

        ' commit (ACTION 40) and update POS transaction 98/23 of a transaction the service never approved
        pos.CommitTrans("999999")
        ' Commit and update of the same unknown id answer with different codes: 14 and 19.
        Assert.Equal("14", pos.TransRespCode)
        Assert.Equal("Invalid transaction ID", pos.TransVerbiage)
        pos.UpdatePOSTrans("999999", 555)
        Assert.Equal("19", pos.TransRespCode)
        Assert.Equal("Invalid transaction number", pos.TransVerbiage)
    End Sub

    <Fact>
    Public Sub QueuedGiftCardPurchaseIsQueuedChangedAndRemoved()
        Using answers As New DialogAnswerer(DialogResult.OK)
            ' The L1/R1 queue starts empty; the queue tests at other registers use L2/R2 and
            ' L3/R3, so they do not touch it.
            Assert.Empty(GiftCardServices.QueryQueuedGiftCardPurchase("L1", "R1", Host, ServiceFixture.Port).GiftCards)

            Assert.True(GiftCardServices.QueuePurchaseGiftCard("L1", "R1", "6000111122223333", 2500))
            Dim queued As GiftCard = GiftCardServices.QueryQueuedGiftCardPurchase("L1", "R1", Host, ServiceFixture.Port).GiftCards.Single()
            Assert.Equal("6000111122223333", queued.CardNumber)
            ' The amount comes back as it was queued (2500), with no scaling.
            Assert.Equal(2500, CInt(queued.Amount))

            Assert.True(GiftCardServices.QueuePurchaseModifyGiftCard("L1", "R1", "6000111122223333", 3000))
            ' Modify replaces the amount of the card already queued, and the list still holds
            ' exactly one card.
            Assert.Equal(3000, CInt(GiftCardServices.QueryQueuedGiftCardPurchase("L1", "R1", Host, ServiceFixture.Port).GiftCards.Single().Amount))

            ' Remove passes the card and its current amount; after it, the queue is empty again.
            Assert.True(GiftCardServices.QueuePurchaseRemoveGiftCard("L1", "R1", "6000111122223333", 3000))
            Assert.Empty(GiftCardServices.QueryQueuedGiftCardPurchase("L1", "R1", Host, ServiceFixture.Port).GiftCards)
            ' each queued change shows the service's answer to the cashier
            Assert.Equal(New String() {"Complete"}, answers.Captions.Distinct().ToArray())
        End Using
    End Sub

    ''' <summary>The register's own location and register (Renvolia.ini) serve the queue.</summary>
    Private Shared Sub AtRegister(ByVal location As String, ByVal register As String, ByVal job As Action)
        ' GlobalProperties are shared static state read by the parameterless queue calls; the
        ' Finally block empties them so later tests see no register set.
        GlobalProperties.Location = location
        GlobalProperties.Register = register
        Try
            job()
        Finally
            GlobalProperties.Location = String.Empty
            GlobalProperties.Register = String.Empty
        End Try
    End Sub

    <Fact>
    Public Sub QueueGiftCardPurchaseTakesCardAndAmountFromItsDialog()
        AtRegister("L3", "R3",
            Sub()
                Using answers As New DialogAnswerer(DialogResult.OK)
                    answers.Fill = Sub(f)
                                       Dim input As frmPurchaseGiftCardInput = TryCast(f, frmPurchaseGiftCardInput)
                                       If input IsNot Nothing Then
                                           input.CardNumber = "6000777788889999"
                                           input.Amount = 4000
                                       End If
                                   End Sub
                    GiftCardServices.QueueGiftCardPurchase()
                    ' The parameterless query uses the register that AtRegister set (L3/R3), not
                    ' the L1/R1 of other tests.
                    Dim queued As GiftCard = GiftCardServices.QueryQueuedGiftCardPurchase().GiftCards.Single()
                    Assert.Equal("6000777788889999", queued.CardNumber)
                    Assert.Equal(4000, CInt(queued.Amount))
                    ' Cancelling the purchase empties the queue, as the next query shows.
                    Assert.True(GiftCardServices.QueueCancelGiftCardPurchase())
                    Assert.Empty(GiftCardServices.QueryQueuedGiftCardPurchase().GiftCards)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub TheGiftCardPurchaseDialogTakesASwipeAfterTypedDigits()
        Dim dialog As frmPurchaseGiftCardInput
        ' The fallback cancels the dialog, so the test cannot hang if the swipe fails to end it.
        Using DialogTyping("textBox_CardNumber", "12%B6000777788889999^GIFT/CARD^4912?", Sub(f) f.DialogResult = DialogResult.Cancel)
            dialog = frmPurchaseGiftCardInput.GetGiftCardDetails()
        End Using
        ' the swipe ends the dialog on its own, and its data stays out of the card number box
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
        ' Only the typed "12" stays in CardNumber; the swiped card is kept out of the box.
        Assert.Equal("12", dialog.CardNumber)
        dialog.Dispose()
    End Sub

    <Fact>
    Public Sub APeriodIsRefusedInTheGiftCardNumberBoxes()
        ' All three dialogs name their card box textBox_CardNumber, so one loop covers them.
        For Each dialog As Form In New Form() {New frmPurchaseGiftCardInput, New frmRedeemGiftCardInput, New frmQueryCardBalance}
            dialog.Show()
            Dim box As Control = dialog.Controls.Find("textBox_CardNumber", True)(0)
            ' The period in "6000.12" is dropped, which leaves "600012".
            TypeInto(box, "6000.12")
            ' Prefixing the type name makes a failure show which dialog let the period through.
            Assert.Equal(dialog.GetType().Name & " 600012", dialog.GetType().Name & " " & box.Text)
            ' (closing a dialog shown without ShowDialog also disposes it)
            dialog.Close()
        Next
    End Sub

    <Fact>
    Public Sub QueuedGiftCardRedemptionBlocksAFundUntilCancelled()
        AtRegister("L2", "R2",
            Sub()
                Using answers As New DialogAnswerer(DialogResult.OK)
                    ' A redemption of 1500 is queued at L2/R2, the register that AtRegister set.
                    Assert.True(GiftCardServices.QueueRedeemGiftCard("6000444455556666", 1500))
                    Assert.Equal("6000444455556666", GiftCardServices.QueryQueuedGiftCardRedemption().CardNumber)

                    Dim pos As clsIxtaLin = NewPos()
                    ' A fund at that same location and register is refused while the redemption
                    ' waits in the queue.
                    pos.GiftCardFund("1", "L2", "R2", 2005, 2500, "PTREE", "6000123412341234")
                    Assert.Equal("One or more Queued transactions exist", pos.TransVerbiage)

                    Assert.True(GiftCardServices.QueueCancelGiftCardRedemption())
                    ' Once the redemption is cancelled, the query returns an empty card number
                    ' rather than Nothing.
                    Assert.Equal("", GiftCardServices.QueryQueuedGiftCardRedemption().CardNumber)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RuntimeConfigurationIsSetAndReadBack()
        Dim update As New ProcessorRuntimeConfigurationUpdate()
        ' Each setting is sent in an update of its own, and True is the service's acknowledgement.
        update.SetTipAmount(2.5D)
        Assert.Equal(True, RuntimeConfigurationController.SendRequestToRenvoliaService(update, True))
        update = New ProcessorRuntimeConfigurationUpdate()
        update.SetRefundAuthorizationCode("AB12")
        Assert.Equal(True, RuntimeConfigurationController.SendRequestToRenvoliaService(update, True))
        update = New ProcessorRuntimeConfigurationUpdate()
        update.SetUseManualCardEntryMode(True)
        Assert.Equal(True, RuntimeConfigurationController.SendRequestToRenvoliaService(update, True))

        update = New ProcessorRuntimeConfigurationUpdate()
        update.SetUseOfflineMode(True)
        update.SetOfflineAuthorizationNumber("OFF1")
        ' Offline mode and its authorisation number go together in one update.
        RuntimeConfigurationController.SendRequestToRenvoliaService(update, True)
        Dim config As ProcessorRuntimeConfiguration = GetConfiguration()
        Assert.True(config.UseOfflineMode)
        Assert.Equal("OFF1", config.OfflineAuthorizationNumber)
        ' Manual entry, set by an earlier update, is still on, so each update changes only what it
        ' sets.
        Assert.True(config.UseManualCardEntryMode)

        update = New ProcessorRuntimeConfigurationUpdate()
        update.SetUseOfflineMode(False)
        RuntimeConfigurationController.SendRequestToRenvoliaService(update, True)
        ' A later update that turns offline mode off is read back as off.
        Assert.False(GetConfiguration().UseOfflineMode)
    End Sub

    Private Shared Function GetConfiguration() As ProcessorRuntimeConfiguration
        Dim request As New ProcessorRuntimeConfigurationUpdate()
        request.SetGetConfiguration(True)
        ' Assert.IsType checks the type of the reply and returns it already cast.
        Return Assert.IsType(Of ProcessorRuntimeConfiguration)(RuntimeConfigurationController.SendRequestToRenvoliaService(request, True))
    End Function

    <Fact>
    Public Sub TerminalAndTransactionQueries()
        Dim request As New ProcessorRuntimeConfigurationUpdate()
        request.SetGetTerminalIds(True)
        ' A fresh installation reports the single terminal T1.
        Assert.Equal("T1", RuntimeConfigurationController.SendRequestToRenvoliaService(request, True))

        ' batch totals 00/55 for that terminal, refused without a licence
        request = New ProcessorRuntimeConfigurationUpdate()
        request.SetCustomTransactionCommand("<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>55</ACTION_TYPE><TERMINAL_NO>T1</TERMINAL_NO></TRANS>")
        Dim totals As String = RuntimeConfigurationController.SendRequestToRenvoliaService(request, True)
        Assert.Contains("<TransRespCode>2</TransRespCode>", totals)

        request = New ProcessorRuntimeConfigurationUpdate()
        request.SetGetLastReceiptForRegisterId("R9")
        ' The reply is typed Object, so CStr is needed before the string assertion.
        Assert.StartsWith("No receipt found", CStr(RuntimeConfigurationController.SendRequestToRenvoliaService(request, True)))

        Dim pos As clsIxtaLin = NewPos()
        pos.CRDBPurchase("1", "L9", "R9", 9001, 700)
        ' The refused purchase is still recorded as the last transaction of L9/R9, with type
        ' Purchase.
        Dim last As New TransactionDetail(TransactionServices.GetLastRenvoliaTransactionForLocationRegister("L9", "R9"))
        Assert.Equal("R9", last.Register)
        Assert.Equal("Purchase", last.TransType)
        Assert.Equal(New TransactionDetail(TerminalServices.GetLastTerminalTransactionForLocationRegister("L9", "R9")).Register, "R9")

        ' The void of the last terminal transaction reports False, since the service refuses it.
        Assert.False(TransactionServices.VoidLastTerminalTransaction("L9", "R9", "AB12"))

        ' close batch for this register: the service finds its terminal and is refused 00/51
        AtRegister("1", "1", Sub()
                                 Dim closed As String = TerminalServices.CloseBatch()
                                 ' The result starts with the local error text and ends with the
                                 ' service's verbiage.
                                 Assert.StartsWith("An error occured sending Batch Close", closed)
                                 Assert.EndsWith("Request not supported", closed)
                             End Sub)
    End Sub

    <Fact>
    Public Sub ARuntimeReplyLongerThanOneReadComesBackWhole()
        ' 40000 characters cannot come in one read, so equality shows that the client keeps
        ' reading until the reply is whole.
        Dim reply As String = "<TRANS><TransRespMsg>" & New String("x"c, 40000) & "</TransRespMsg></TRANS>"
        Dim request As New ProcessorRuntimeConfigurationUpdate()
        request.SetCustomTransactionCommand("<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>55</ACTION_TYPE></TRANS>")
        Assert.Equal(reply, ServiceAnswering(reply, Function() CommunicationController.SendConfigurationUpdate(request, True)))
    End Sub

    <Fact>
    Public Sub TheLastReceiptComesBackAsTheServiceSentIt()
        ' The record and group separator characters must come back intact, byte for byte.
        Dim receipt As String = "000001CUSTOMER COPY" & ChrW(30) & ChrW(29) & "000002TOTAL 7.00"
        Dim request As New ProcessorRuntimeConfigurationUpdate()
        request.SetGetLastReceiptForRegisterId("R9")
        Assert.Equal(receipt, ServiceAnswering(receipt, Function() CommunicationController.SendConfigurationUpdate(request, True)))
    End Sub

    ''' <summary>
    ''' A stand-in of the service's POS port for a test: each connection's request is added to
    ''' received and answered with answer(request), or, where that is Nothing, left open without
    ''' a reply. Stopping the listener ends it.
    ''' </summary>
    Private Shared Function PosPortStandIn(ByVal answer As Func(Of String, String), ByVal received As List(Of String)) As System.Net.Sockets.TcpListener
        ' Port 0 lets the system pick a free port; PortOf reads back the one chosen.
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    While True
                        Dim client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                        ' One Receive of up to 64 KiB is taken as the whole request.
                        Dim buffer(65535) As Byte
                        Dim request As String = Text.Encoding.UTF8.GetString(buffer, 0, client.Client.Receive(buffer))
                        SyncLock received
                            received.Add(request)
                        End SyncLock
                        Dim reply As String = answer(request)
                        ' A Nothing answer leaves the connection open with no reply, so the caller
                        ' waits until its own timeout.
                        If reply IsNot Nothing Then
                            client.Client.Send(Text.Encoding.UTF8.GetBytes(reply))
                            client.Close()
                        End If
                    End While
                Catch ex As System.Net.Sockets.SocketException
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
        Return listener
    End Function

    Private Shared Function PortOf(ByVal listener As System.Net.Sockets.TcpListener) As Integer
        Return CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
    End Function

    <Fact>
    Public Sub AServiceThatTakesTheRequestButNeverAnswersEndsInATimeOut()
        Dim received As New List(Of String)
        ' No request is ever answered, so every exchange ends in the client's timeout.
        Dim listener As System.Net.Sockets.TcpListener = PosPortStandIn(Function(r) Nothing, received)
        Try
            Dim pos As New clsIxtaLin(Host, PortOf(listener))
            ' the version registration 99/02 waits one second, and so does its follow-up
            Dim job As New Threading.Thread(Sub() pos.Initialize()) With {.IsBackground = True}
            job.Start()
            ' Join is bounded at 30 s, so a call that never returns fails the test instead of
            ' hanging it.
            Assert.True(job.Join(30000), "the call did not return")
            Assert.Equal("Communication with server time out", pos.TransVerbiage)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnUnansweredPurchaseIsFollowedUpWithItsOwnIdAndTheFollowUpsReplyIsRead()
        Dim received As New List(Of String)
        ' one CRDB provider, a one-second timeout (0 + 1000 ms), no answer to the purchase
        Dim listener As System.Net.Sockets.TcpListener = PosPortStandIn(
            Function(r)
                If r.Contains("<ACTION_TYPE>00</ACTION_TYPE><PROVIDER>") Then Return "<TRANS><TransRespCode>0</TransRespCode><TransRespMsg>NUA|1</TransRespMsg></TRANS>"
                If r.Contains("<ACTION_TYPE>04</ACTION_TYPE>") Then Return "<TRANS><TransRespCode>0</TransRespCode><TransRespMsg>0</TransRespMsg></TRANS>"
                If r.Contains("<ACTION_TYPE>52</ACTION_TYPE>") Then Return "<TRANS><TransRespCode>0</TransRespCode><TransRespMsg>Approved</TransRespMsg><PAYLinqTransId>5551</PAYLinqTransId></TRANS>"
                Return Nothing
            End Function, received)
        Try
            Dim pos As New clsIxtaLin(Host, PortOf(listener))
            Dim job As New Threading.Thread(
                Sub()
                    ' the timed-out message box is answered OK
                    Using New DialogAnswerer(DialogResult.OK)
                        pos.CRDBPurchase("1", "L1", "R1", 1010, 1250)
                    End Using
                End Sub) With {.IsBackground = True}
            job.Start()
            Assert.True(job.Join(60000), "the call did not return")
            ' The follow-up 52 carries the purchase's own POS id, 1010.
            Assert.Contains(received, Function(r) r.Contains("<ACTION_TYPE>52</ACTION_TYPE><REQ_TRANS_ID>1010</REQ_TRANS_ID>"))
            Assert.Equal("0", pos.TransRespCode)
            ' The approval and the PAYLinq id come from the follow-up's reply.
            Assert.Equal("5551", pos.PAYLinqTransId)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TerminalCloseBatchClosesTheTerminalGivenOrAllOfThem()
        Dim received As New List(Of String)
        Dim listener As System.Net.Sockets.TcpListener = PosPortStandIn(
            Function(r)
                If r.Contains("<ACTION_TYPE>51</ACTION_TYPE>") Then Return "<TRANS><TransRespCode>0</TransRespCode></TRANS>"
                ' The terminal list is answered as the plain text "T1,T2", not as a TRANS message.
                If r.Contains("GetTerminalIds") Then Return "T1,T2"
                Return ""
            End Function, received)
        ' TerminalCloseBatch is private and static, so it is found by reflection through its
        ' (String, Boolean) signature.
        Dim closeBatch As Reflection.MethodInfo = GetType(RuntimeConfigurationController).GetMethod("TerminalCloseBatch", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, New Type() {GetType(String), GetType(Boolean)}, Nothing)
        ' IpPort is shared static state; the Finally block restores the fixture's port for the
        ' other tests.
        CommunicationController.IpPort = PortOf(listener)
        Try
            ' a selection of terminals would be cancelled
            Using New DialogAnswerer(DialogResult.Cancel)
                ' A terminal id with False closes only that terminal.
                closeBatch.Invoke(Nothing, New Object() {"T2", False})
                Dim closed As Func(Of String()) = Function() received.Where(Function(r) r.Contains("<ACTION_TYPE>51</ACTION_TYPE>")).ToArray()
                Assert.Equal(New String() {"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>T2</TERMINAL_NO></TRANS>"}, closed())
                received.Clear()
                ' An empty id with True closes every terminal in the returned list, in list order.
                closeBatch.Invoke(Nothing, New Object() {"", True})
                Assert.Equal(New String() {"<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>T1</TERMINAL_NO></TRANS>",
                                           "<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>T2</TERMINAL_NO></TRANS>"}, closed())
            End Using
        Finally
            CommunicationController.IpPort = ServiceFixture.Port
            listener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Runs job against a stand-in of the service's POS port that answers the request with reply
    ''' in one send and, as the service does, keeps the connection open.
    ''' </summary>
    Private Shared Function ServiceAnswering(ByVal reply As String, ByVal job As Func(Of Object)) As Object
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        ' The peer reads the request once and replies in a single send, then blocks on a second
        ' Receive until the client closes its end.
        Dim peer = Threading.Tasks.Task.Run(Sub()
                                                Using client = listener.AcceptTcpClient()
                                                    Dim request(4095) As Byte
                                                    client.Client.Receive(request)
                                                    client.Client.Send(Text.Encoding.UTF8.GetBytes(reply))
                                                    ' open until the job closes its end
                                                    client.Client.Receive(request)
                                                End Using
                                            End Sub)
        CommunicationController.IpPort = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        Try
            Return job()
        Finally
            CommunicationController.IpPort = ServiceFixture.Port
            listener.Stop()
            ' The wait is bounded at 5 s, so a peer still blocked in Receive cannot stall the
            ' test.
            peer.Wait(5000)
        End Try
    End Function
End Class
