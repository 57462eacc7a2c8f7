' A Windows Forms dialog that runs gift-card operations (balance inquiry, sale, refund, redemption
' and a pending-transaction list) through clsIxtaLin objects built from
' GlobalProperties.RenvoliaHost and RenvoliaPort. The constructor calls SubscribeEvents, which
' wires each button to one private method. Each operation hides the form, creates a fresh
' clsIxtaLin, makes one call and treats TransRespCode "0" as success. On any other code it shows
' TransRespMsg unless TransactionCancel is set, then shows the form again. Option Compare Text
' makes the string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Drawing.Printing
Imports System.Text

Public Class frmGiftCardOptions
    ''' <summary>
    ''' Button text set by ToggleCollapse: _upArrow while the options panel is shown, _downArrow
    ''' while it is collapsed.
    ''' </summary>
    Public Const _upArrow As String = "é"
    Public Const _downArrow As String = "ê"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so that the buttons it attaches handlers to already
        ' exist.
        SubscribeEvents()
    End Sub

    ''' <summary>
    ''' GetBalance - Gets the account balance from a gift card
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetBalance()
        Me.Hide()
        ' A new clsIxtaLin is created for each click, so no response state carries over between
        ' operations.
        Dim payLinq As New clsIxtaLin(GlobalProperties.RenvoliaHost, GlobalProperties.RenvoliaPort)
        payLinq.GiftCardInquiry("", "")
        ' Any code other than "0" is a failure, and a cancelled transaction shows no message.
        If (payLinq.TransRespCode <> "0") Then
            If (Not payLinq.TransactionCancel) Then
                MessageBox.Show(Me, payLinq.TransRespMsg, String.Empty, MessageBoxButtons.OK)
            End If
        End If

        Me.Show()
    End Sub

    ''' <summary>
    ''' GetPendingTransaction - Displays a list of pending transactions which have not been settled
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetPendingTransaction()
        Me.Hide()
        ' The form is hidden while the list is shown, and Nothing is passed as the argument.
        GiftCardServices.ShowPendingTransactions(Nothing)
        Me.Show()
    End Sub

    ''' <summary>
    ''' PrintReceipt - Prints paramter text to default printer
    ''' </summary>
    ''' <param name="text"></param>
    ''' <remarks></remarks>
    Private Sub PrintReceipt ( ByVal text As String)

        ' Null or empty text prints nothing and creates no PrintDocument.
        If Not String.IsNullOrEmpty(text) Then
            Dim buffer As Byte() = {&H1E, &H1D}
            ' The receipt is split on the separator built from buffer. StringSplitOptions.None
            ' keeps empty pieces, so "A"+sep+sep+"B" gives "A", "", "B", and the page handler
            ' prints only two lines.
            Dim result As String() = text.Split(New String() {Encoding.ASCII.GetString(buffer)}, StringSplitOptions.None)

            Dim pd As New PrintDocument()
            ' Event listener handler for printing
            AddHandler pd.PrintPage, Sub(sender1 As Object, e1 As PrintPageEventArgs)

                                         ' yPos starts at the top of the page, and the line height
                                         ' comes from measuring a sample string once per page.
                                         Dim yPos As Single = 0
                                         Dim fontDummy As SizeF
                                         Using measureFont As New Font("Arial", 9)
                                             fontDummy = e1.Graphics.MeasureString("jEst", measureFont)
                                         End Using

                                         Using lineFont As New Font("Consolas", 9), lineBrush As New SolidBrush(Color.Black)
                                             ' Each non-empty piece is drawn at the left edge and
                                             ' yPos advances one measured height, so empty pieces
                                             ' leave no gap. HasMorePages is never set, so all
                                             ' lines go on one page.
                                             For Each line As String In result
                                                 If Not String.IsNullOrEmpty(line) Then
                                                     e1.Graphics.DrawString(line, lineFont, lineBrush, New RectangleF(0, yPos, pd.DefaultPageSettings.PrintableArea.Width, pd.DefaultPageSettings.PrintableArea.Height))
                                                     yPos += fontDummy.Height
                                                 End If
                                             Next
                                         End Using

                                     End Sub
            ' Print raises PrintPage, and Finally disposes the document even if printing throws.
            Try
                pd.Print()
            Finally
                pd.Dispose()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' PurchaseGiftCard - To purchase a gift card
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PurchaseGiftCard()
        Me.Hide()
        Dim payLinq As New clsIxtaLin(GlobalProperties.RenvoliaHost, GlobalProperties.RenvoliaPort)
        ' Sale and refund make the same GiftCardFund call and differ only in the last flag, False
        ' here and True in RefundToGiftCard.
        payLinq.GiftCardFund("", GlobalProperties.Location, GlobalProperties.Register, 0, 0, "", "", True, False)
        If (payLinq.TransRespCode <> "0") Then
            If (Not payLinq.TransactionCancel) Then
                MessageBox.Show(Me, payLinq.TransRespMsg, String.Empty, MessageBoxButtons.OK)
            End If
        End If

        Me.Show()
    End Sub

    ''' <summary>
    ''' RedeemGiftCard - Performs the redemption process
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RedeemGiftCard()
        Me.Hide()
        Dim payLinq As New clsIxtaLin(GlobalProperties.RenvoliaHost, GlobalProperties.RenvoliaPort)
        ' The call passes 1 where the fund calls pass 0, and both flags are True.
        payLinq.GiftCardRedeem("", GlobalProperties.Location, GlobalProperties.Register, 1, 0, "", "", True, True)
        ' Only a successful redemption is committed, using PAYLinqTransId from the same object
        ' that made the call.
        If payLinq.TransRespCode = "0" Then
            payLinq.CommitTrans(payLinq.PAYLinqTransId)
        Else
            If (Not payLinq.TransactionCancel) Then
                MessageBox.Show(Me, payLinq.TransRespMsg, String.Empty, MessageBoxButtons.OK)
            End If
        End If
        Me.Show()
    End Sub

    ''' <summary>
    ''' RefundToGiftCard - Refunds value to a gift card
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefundToGiftCard()
        Me.Hide()
        Dim payLinq As New clsIxtaLin(GlobalProperties.RenvoliaHost, GlobalProperties.RenvoliaPort)
        payLinq.GiftCardFund("", GlobalProperties.Location, GlobalProperties.Register, 0, 0, "", "", True, True)
        If (payLinq.TransRespCode <> "0") Then
            If (Not payLinq.TransactionCancel) Then
                MessageBox.Show(Me, payLinq.TransRespMsg, String.Empty, MessageBoxButtons.OK)
            End If
        End If

        Me.Show()
    End Sub

    ''' <summary>
    ''' SubscribeEvents - Event listeners
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SubscribeEvents()

        ' Every handler ignores sender and eventArgs and just calls its method.
        AddHandler  button_CheckBalance.Click, Sub (sender, eventArgs) GetBalance()
        AddHandler  button_Close.Click, Sub (sender, eventArgs) Me.Close()
        AddHandler  button_PendingTransactions.Click, Sub (sender, eventArgs) GetPendingTransaction()
        AddHandler  button_Redeem.Click, Sub (sender, eventArgs) RedeemGiftCard()
        AddHandler  button_Return.Click, Sub (sender, eventArgs) RefundToGiftCard()
        AddHandler  button_Sale.Click, Sub (sender, eventArgs) PurchaseGiftCard()
        AddHandler  button_ToggleCollapse.Click, Sub (sender, eventArgs) ToggleCollapse()

    End Sub

    ''' <summary>
    ''' VoidTransaction - Not currently exposed
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VoidTransaction()

        ' Unlike the other operations, this one does not hide the form.
        Dim payLinq As New clsIxtaLin(GlobalProperties.RenvoliaHost, GlobalProperties.RenvoliaPort)
        payLinq.GiftCardVoid("", GlobalProperties.Location, GlobalProperties.Register, 0, "", 0)
        ' An empty response code returns silently, with no receipt and no message.
        If (payLinq.TransRespCode = String.Empty) Then Return

        If (payLinq.TransRespCode = "0") Then
            ' The customer receipt is printed before the confirmation is shown.
            PrintReceipt(payLinq.CustomerReceipt)
            MessageBox.Show(Me, "Transaction successfully voided", String.Empty, MessageBoxButtons.OK)
        Else
            If (Not payLinq.TransactionCancel) Then
                MessageBox.Show(Me, "Void failed:" & Environment.NewLine & Environment.NewLine & payLinq.TransRespMsg, String.Empty, MessageBoxButtons.OK)
            End If
        End If

    End Sub

    ''' <summary>
    ''' ToggleCollapse - Hides/Displayes the form depending on current state and current size
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ToggleCollapse()

        ' A height of 125 is the collapsed size. A form at 300 collapses to 125, and one at 125 or
        ' below expands to 500.
        If Me.Height > 125 Then
            button_ToggleCollapse.Text = _downArrow
            panel_Options.Visible = False
            Me.Height = 125
        Else
            button_ToggleCollapse.Text = _upArrow
            panel_Options.Visible = True
            Me.Height = 500
        End If

    End Sub
End Class
