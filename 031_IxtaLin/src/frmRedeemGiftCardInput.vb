' A Windows Forms dialog takes a gift card number and an amount to redeem, keeping amounts as
' whole hundredths. Validate asks clsIxtaLin.GiftCardBalance for the card's balance and, when it
' is above zero, locks the card box and opens the amount box and Redeem button; Redeem then
' rejects amounts that are zero or above that balance. Keys typed after a % or ; are held back as
' swipe data, and a System.Timers timer tied to the form finishes the read by raising
' SwipeComplete with the collected text and setting DialogResult to OK.
Imports System.Timers
Imports IxtaLin.clsIxtaLin
Public Class frmRedeemGiftCardInput
    Public Event SwipeComplete(ByVal strValueRead As String, ByRef boolStopProc As Boolean)
    ''' <summary>
    ''' Polling time after which a read counts as finished: with the 200 ms timer from the
    ''' constructor, ticks add 200, 400, 600, so the third tick completes.
    ''' </summary>
    Private Const READ_TIMEOUT_MILSEC As Integer = 500
    Private Const READ_CHAR_INTERVAL_MILISEC As Integer = 100

    Private WithEvents tmrProgressUpdate As System.Timers.Timer
    Private m_dblTotalReadTimeOut As Double
    Private m_boolManual As Boolean = False
    Private m_strValueRead As String = ""
    Private m_boolNonCdType As Boolean
    Private m_objSerialCom As clsSerialPortCom
    Private m_availableBalance As Double = 0

    Property Amount() As Integer
        Get
            ' Positive text is scaled to hundredths, so "12.34" gives 1233.99… and Convert.ToInt32
            ' rounds it to 1234; unparseable text gives 0.
            Dim d As Double
            Double.TryParse(textBox_Amount.Text.Trim, d)
            If d > 0 Then d = d * 100
            Return Convert.ToInt32(d)
        End Get
        Set(ByVal Value As Integer)
            ' 1234 is shown as "12.34"; zero or negative values are written unscaled, so -5 shows
            ' "-5.00".
            If Value > 0 Then
                textBox_Amount.Text = (Value / 100).ToString("N2")
            Else
                textBox_Amount.Text = Value.ToString("N2")
            End If
        End Set
    End Property

    Public Property CardNumber() As String
        Get
            Return textBox_CardNumber.Text.Trim
        End Get
        Set(ByVal Value As String)
            textBox_CardNumber.Text = Value.Trim
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' With boolSerialScan the timer exists before any key arrives; SynchronizingObject makes its
    ''' Elapsed handler run on the form's thread.
    ''' </summary>
    Public Sub New(ByVal boolSerialScan As Boolean, ByVal boolNonCdType As Boolean)
        InitializeComponent()
        If (boolSerialScan) Then
            tmrProgressUpdate = New System.Timers.Timer(200)
            tmrProgressUpdate.SynchronizingObject = Me
        End If
        m_boolNonCdType = boolNonCdType
        ' The Elapsed handler is raised on the UI thread through SynchronizingObject.
        CheckForIllegalCrossThreadCalls = False
    End Sub

    ''' <summary>
    ''' The form is returned after the modal dialog closes, so the caller can still read CardNumber,
    ''' Amount and CardManualInput from it.
    ''' </summary>
    Public Shared Function GetGiftCardDetails() As frmRedeemGiftCardInput
        Dim objGiftCard As New frmRedeemGiftCardInput
        objGiftCard.TopMost = True
        objGiftCard.ShowDialog()
        Return objGiftCard
    End Function

    Public ReadOnly Property CardManualInput() As Boolean
        Get
            CardManualInput = m_boolManual
        End Get
    End Property

    Private Sub tmrProgressUpdate_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrProgressUpdate.Elapsed
        ' Stopping first keeps a serial read that outlasts the interval from overlapping the next
        ' tick.
        tmrProgressUpdate.Stop()

        Dim boolStop As Boolean
        ' Serial data is collected only while no card number has been typed.
        If Not IsNothing(m_objSerialCom) AndAlso textBox_CardNumber.Text.Trim().Length = 0 Then
            Dim strVal As String = ""
            m_objSerialCom.ReadSerialData(strVal, 1000)
            m_strValueRead &= strVal
            m_dblTotalReadTimeOut += tmrProgressUpdate.Interval
        End If
        ' Without a serial object the first tick ends the read at once; otherwise it ends once the
        ' summed intervals reach the limit.
        If IsNothing(m_objSerialCom) OrElse m_dblTotalReadTimeOut >= READ_TIMEOUT_MILSEC Then
            RaiseEvent SwipeComplete(m_strValueRead, boolStop)
            ' Clearing the buffer lets the next swipe start fresh instead of appending to this
            ' one.
            m_strValueRead = ""
            m_boolManual = False
            DialogResult = System.Windows.Forms.DialogResult.OK
        End If
        Try
            ' Ticking continues only for serial reading; keyboard swipes end after one tick.
            If Not Me.IsDisposed AndAlso Not IsNothing(m_objSerialCom) Then
                tmrProgressUpdate.Start()
            End If
        Catch

        End Try
    End Sub

    Private Sub cmd_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub txt_card_no_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles textBox_CardNumber.KeyPress
        ' Only digits, Backspace and Delete (code 127) reach the card box.
        If e.KeyChar <> ChrW(127) AndAlso e.KeyChar <> Convert.ToChar(Keys.Back) AndAlso Char.IsNumber(e.KeyChar) = False Then
            e.Handled = True
        End If
    End Sub

    Private Sub ScanForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If Char.IsWhiteSpace(e.KeyChar) = False Then
            ' Keys "1" then "2" leave the buffer "2"; keys ";" then "1" give ";1".
            If Not (m_strValueRead.StartsWith("%") OrElse m_strValueRead.StartsWith(";")) Then
                m_strValueRead = ""
            End If
            m_strValueRead = m_strValueRead & e.KeyChar
        End If

        ' Input from a % or ; on is swipe data; before one, the buffer keeps only the latest key.
        ' Swipe data is kept out of the text box and ended by the timer.
        If m_strValueRead.ToUpper.StartsWith("%") OrElse m_strValueRead.ToUpper.StartsWith(";") Then
            e.Handled = True
            If tmrProgressUpdate Is Nothing Then
                tmrProgressUpdate = New System.Timers.Timer(READ_TIMEOUT_MILSEC)
                tmrProgressUpdate.SynchronizingObject = Me
            End If
            tmrProgressUpdate.Start()
        End If
    End Sub

    Private Sub cmd_ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd_ok.Click
        Dim amount As Double
        Double.TryParse(textBox_Amount.Text, amount)
        ' The entry is scaled to hundredths before comparing: with balance 2500, entering 30.00
        ' gives 3000 and is rejected.
        If amount <= 0 OrElse amount * 100 > m_availableBalance Then
            MsgBox(String.Format("Gift Card {0} has an available balance of {1}.  Please enter an amount up to balance of {1} to redeem", textBox_CardNumber.Text, (m_availableBalance / 100).ToString("N2")), MsgBoxStyle.OkOnly, String.Empty)
        Else
            DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub button_Validate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles button_Validate.Click
        Dim strCardNo As String = textBox_CardNumber.Text
        Dim IxtaLin As clsIxtaLin
        IxtaLin = New clsIxtaLin
        IxtaLin.GiftCardBalance("", textBox_CardNumber.Text)

        Dim balance As Int32 = 0
        ' The balance is read as whole hundredths; text that does not parse becomes 0 and is
        ' treated as a zero balance.
        Int32.TryParse(IxtaLin.CardBalance, balance)
        If balance <= 0 Then
            If vbYes = MsgBox(String.Format("Gift Card {0} has a zero balance.  Would you like to enter another Gift Card?", strCardNo), MsgBoxStyle.YesNo, "Confirm") Then
                textBox_CardNumber.Text = String.Empty
                textBox_CardNumber.Focus()
            End If
        Else
            ' Saving the balance here is what lets Redeem accept amounts; before a successful
            ' check it stays 0.
            m_availableBalance = balance
            textBox_Amount.Text = (balance / 100).ToString("N2")
            textBox_Amount.Enabled = True
            ' The card box is locked so the balance stays matched to the card that was checked.
            textBox_CardNumber.Enabled = False
            button_Validate.Visible = False
            cmd_ok.Visible = True
            MsgBox(String.Format("Gift Card {0} has a balance of {1}.  Click Redeem to apply up to this amount to the next purchase.  You may also change the amount to be applied.", strCardNo, textBox_Amount.Text), MsgBoxStyle.OkOnly, String.Empty)
        End If
    End Sub
End Class
