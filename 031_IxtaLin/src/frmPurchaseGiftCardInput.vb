' Collects a gift card number and a load amount in a dialog, with an on-screen keypad docked to
' its right edge. A card swipe comes in either as keystrokes that begin with "%" or ";", or from a
' serial reader polled by a timer. Either way the characters gather in one buffer until the timer
' decides the read is over. It then raises SwipeComplete with the buffer and closes the dialog
' with OK. OK after a manual entry also closes with OK, and callers read the results back from the
' returned form.
Option Compare Text
Imports System.IO.Ports
Public Class frmPurchaseGiftCardInput

    Public Event SwipeComplete(ByVal strValueRead As String, ByRef boolStopProc As Boolean)

    ''swipe time out 
    Const READ_TIMEOUT_MILSEC As Integer = 500
    Const READ_CHAR_INTERVAL_MILISEC As Integer = 100

    Private WithEvents tmrProgressUpdate As Timers.Timer

    ''' <summary>
    ''' Running total of timer intervals spent polling the serial reader; a swipe is treated as
    ''' finished once it reaches READ_TIMEOUT_MILSEC.
    ''' </summary>
    Private m_dblTotalReadTimeOut As Double
    Private m_boolManual As Boolean = False
    ''' <summary>
    ''' Swipe buffer shared by the form's KeyPress handler, which fills it, and the timer handler,
    ''' which hands it to SwipeComplete and clears it.
    ''' </summary>
    Private m_strValueRead As String = ""
    Private m_boolNonCdType As Boolean
    Private m_objSerialCom As clsSerialPortCom
    Private keypad As frmKeyPad = New frmKeyPad

    ''' <summary>
    ''' Stored in hundredths but shown in units. Setting 2550 shows "25.50", and reading "25.50"
    ''' gives 25.50 * 100 = 2550. A zero or negative value is shown and returned unscaled.
    ''' </summary>
    Public Property Amount() As Integer
        Get
            Dim amt As Double
            Double.TryParse(textBox_Amount.Text.Trim, amt)
            If amt > 0 Then
                amt *= READ_CHAR_INTERVAL_MILISEC
            End If
            Return CInt(amt)
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                textBox_Amount.Text = (value / 100).ToString("N2")
            Else
                textBox_Amount.Text = value.ToString("N2")
            End If
        End Set
    End Property

    Public Property CardNumber() As String
        Get
            Return textBox_CardNumber.Text.Trim
        End Get
        Set(ByVal value As String)
            textBox_CardNumber.Text = value.Trim
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal boolSerialScan As Boolean, ByVal boolNonCdType As Boolean)
        InitializeComponent()
        If boolSerialScan = True Then
            ' With serial scanning the poll runs every 500 * 0.4 = 200 ms, so at least three ticks
            ' (200, 400, 600) pass before the total reaches 500.
            tmrProgressUpdate = New System.Timers.Timer(READ_TIMEOUT_MILSEC * 0.4)
            tmrProgressUpdate.SynchronizingObject = Me
        End If

        m_boolNonCdType = boolNonCdType

        ' The Timers.Timer Elapsed handler is raised on this form's thread and touches controls. This shared
        ' switch turns off the cross-thread check for every form in the process.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    End Sub


    ''' <summary>
    ''' The amount is passed through the Amount setter, so it is expected in hundredths. The card
    ''' number box is disabled so only the amount can be changed.
    ''' </summary>
    Public Shared Function EditGiftCardDetails(ByVal cardNumber As String, ByVal amount As Double) As frmPurchaseGiftCardInput
        Dim scan As frmPurchaseGiftCardInput = New frmPurchaseGiftCardInput
        scan.TopMost = True
        scan.Amount = CInt(amount)
        scan.CardNumber = cardNumber
        scan.textBox_CardNumber.Enabled = False
        scan.ShowDialog()
        Return scan
    End Function

    ''' <summary>
    ''' Both factories use the parameterless constructor, so no timer exists until a sentinel
    ''' keystroke creates one.
    ''' </summary>
    Public Shared Function GetGiftCardDetails() As frmPurchaseGiftCardInput
        Dim scan As frmPurchaseGiftCardInput = New frmPurchaseGiftCardInput
        scan.TopMost = True
        scan.ShowDialog()
        Return scan
    End Function

    ''' <summary>
    ''' Docks the keypad and wires its keys, then reactivates this form so focus stays on its text
    ''' boxes instead of the keypad.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        PositionKeypad()
        AddHandler keypad.KeyPress, AddressOf KeyPad_KeyReceived
        keypad.Show()
        Me.Activate()
    End Sub

    Public ReadOnly Property CardManualInput() As Boolean
        Get
            Return m_boolManual
        End Get
    End Property

    ''' <summary>
    ''' Stops the timer while it works so ticks cannot overlap. The reader is polled and the elapsed
    ''' total counted only while the card number box is empty. With no serial reader the first tick
    ''' completes the swipe.
    ''' </summary>
    Private Sub tmrProgressUpdate_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrProgressUpdate.Elapsed
        'check how long 
        tmrProgressUpdate.Stop()
        Dim stopProcess As Boolean

        If Not IsNothing(m_objSerialCom) AndAlso Me.textBox_CardNumber.Text.Trim.Length = 0 Then
            Dim strOutput As String = ""
            m_objSerialCom.ReadSerialData(strOutput, READ_TIMEOUT_MILSEC * 2)
            m_strValueRead += strOutput
            m_dblTotalReadTimeOut += tmrProgressUpdate.Interval
        End If

        If IsNothing(m_objSerialCom) OrElse m_dblTotalReadTimeOut >= READ_TIMEOUT_MILSEC Then
            RaiseEvent SwipeComplete(m_strValueRead, stopProcess)
            m_strValueRead = ""
            m_boolManual = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        'start the timer if its still there
        Try
            ' Restarting is skipped once the form is disposed or without a reader, which ends the
            ' polling loop.
            If Not Me.IsDisposed AndAlso Not IsNothing(m_objSerialCom) Then
                tmrProgressUpdate.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmd_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub txt_card_no_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles textBox_CardNumber.KeyPress
        ' Lets only digits, Delete and Backspace reach the card number box.
        If e.KeyChar <> ChrW(127) AndAlso e.KeyChar <> Convert.ToChar(Keys.Back) AndAlso Not Char.IsNumber(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub ScanForm_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        ' KeyPreview lets the form see every key before the focused box. Non-whitespace keys
        ' are buffered; a buffer that does not begin with a sentinel keeps only the latest key.
        If Not Char.IsWhiteSpace(e.KeyChar) Then
            If Not (m_strValueRead.StartsWith("%") OrElse m_strValueRead.StartsWith(";")) Then
                m_strValueRead = ""
            End If
            m_strValueRead += e.KeyChar
        End If

        ' Once the buffer starts with a sentinel, each further key is swallowed and the timer is
        ' started so the swipe can be completed.
        If m_strValueRead.ToUpper.StartsWith("%") OrElse m_strValueRead.ToUpper.StartsWith(";") Then
            e.Handled = True

            If tmrProgressUpdate Is Nothing Then
                tmrProgressUpdate = New System.Timers.Timer(READ_TIMEOUT_MILSEC)
                tmrProgressUpdate.SynchronizingObject = Me
            End If
            tmrProgressUpdate.Start()
        End If

    End Sub


    Private Sub cmd_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_ok.Click

        Dim amt As Double
        Double.TryParse(textBox_Amount.Text.Trim, amt)

        If amt <= 0 Then
            MsgBox("Please enter a valid amount for this Gift Card")
            Return
        End If

        ' Any answer other than No confirms. A non-empty card number marks the entry as manual.
        If MsgBox(String.Format("Load {0} on to this Gift Card?", amt.ToString("c")), MsgBoxStyle.YesNo, "Confirm Load Amount") <> MsgBoxResult.No Then
            m_boolManual = textBox_CardNumber.Text.Trim.Length > 0
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Edits whichever text box has focus. "CLR" empties it and "BKSP" drops the last character. A
    ''' default "0.00" is replaced by the first key rather than appended to, so pressing "5" gives
    ''' "5".
    ''' </summary>
    Private Sub KeyPad_KeyReceived(ByVal key As String)
        If TypeOf Me.ActiveControl Is System.Windows.Forms.TextBox OrElse _
           TypeOf Me.ActiveControl Is System.Windows.Forms.MaskedTextBox Then
            Select Case key.ToUpper
                Case "CLR"
                    Me.ActiveControl.Text = String.Empty
                    Exit Select
                Case "BKSP"
                    If Me.ActiveControl.Text.Length > 0 Then
                        Me.ActiveControl.Text = Me.ActiveControl.Text.Substring(0, Me.ActiveControl.Text.Length - 1)
                    End If
                    Exit Select
                Case Else
                    If Me.ActiveControl.Text = "0.00" Then
                        Me.ActiveControl.Text = key
                    Else
                        Me.ActiveControl.Text += key
                    End If
                    Exit Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Keeps the keypad docked to the form's right edge whenever the form moves.
    ''' </summary>
    Protected Overrides Sub OnMove(ByVal e As System.EventArgs)
        MyBase.OnMove(e)
        PositionKeypad()
        Me.Activate()
    End Sub

    Private Sub PositionKeypad()
        keypad.Location = New Point(Me.Location.X + Me.Width, Me.Location.Y)
    End Sub

End Class
