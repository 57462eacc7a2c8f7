' Collects a card number, either from a reader or by hand, and closes the form with OK when one
' arrives. Reader data comes in as keystrokes that begin with a track sentinel, or from a serial
' port object that a timer polls. In both cases the timer's Elapsed handler raises SwipeComplete
' with the buffered text and marks the entry as not manual. Manual entry uses the card number box,
' an expiry box that appears once a digit is typed unless the non-card flag is set, and the checks
' in the OK button. An optional on-screen keypad sits to the right of the form and types into
' whichever text box has focus.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Timers


Friend Class frmCardInput

    ''' <summary>
    ''' Raised from the timer handler with the whole buffered reader text, just before the form
    ''' closes with OK.
    ''' </summary>
    Public Event SwipeComplete(ByVal strValueRead As String, ByRef boolStopProc As Boolean)
    Private keypad As New frmKeyPad
    Const READ_TIMEOUT_MILSEC As Integer = 500
    Const READ_CHAR_INTERVAL_MILISEC As Integer = 100
    Private WithEvents tmrProgressUpdate As System.Timers.Timer
    ''' <summary>
    ''' Milliseconds of serial polling so far, grown by one timer interval per tick and compared
    ''' against READ_TIMEOUT_MILSEC.
    ''' </summary>
    Private m_dblTotalReadTimeOut As Double
    Private m_boolManual As Boolean = False
    ''' <summary>
    ''' Holds reader characters for both the keyboard path and the serial path, and is emptied once
    ''' SwipeComplete is raised.
    ''' </summary>
    Private m_strValueRead As String = ""
    Private m_boolShowKeyboard As Boolean = True
    Private m_boolNonCdType As Boolean
    Dim m_objSerialCom As clsSerialPortCom

    Public WriteOnly Property ShowKeyboard() As Boolean
        Set(ByVal Value As Boolean)
            m_boolShowKeyboard = Value
        End Set
    End Property

    Public Sub New(ByVal boolSerialScan As Boolean, ByVal boolNonCdType As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        If (boolSerialScan) Then
            tmrProgressUpdate = New System.Timers.Timer(200)
            tmrProgressUpdate.SynchronizingObject = Me
        End If
        m_boolNonCdType = boolNonCdType
        ' The timer's Elapsed handler is marshalled onto this form's thread through SynchronizingObject.
        ' This turns off the application-wide cross-thread check.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    End Sub
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' The keypad is shown only if ShowKeyboard was not set to False before the form appeared.
        If m_boolShowKeyboard Then
            PositionKeypad()
            AddHandler keypad.KeyPress, AddressOf KeyPad_KeyReceived
            keypad.Show()
        End If
        Activate()

    End Sub
    Public ReadOnly Property CardManualInput() As Boolean
        Get
            Return m_boolManual
        End Get
    End Property
    Private Sub tmrProgressUpdate_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrProgressUpdate.Elapsed
        ' The timer is stopped while the tick does its work so that ticks cannot overlap, and it
        ' is restarted at the end only while a serial object exists.
        tmrProgressUpdate.Stop()
        If Not IsNothing(m_objSerialCom) Then
            ' Polling is skipped once the user has typed a card number, so the elapsed total stops
            ' growing as well.
            If txt_card_no.Text.Trim.Length = 0 Then
                Dim strPartialValueRead As String = ""
                m_objSerialCom.ReadSerialData(strPartialValueRead, 1000)
                m_strValueRead += strPartialValueRead
                m_dblTotalReadTimeOut += tmrProgressUpdate.Interval
            End If
        End If
        ' Without a serial object the first tick completes the swipe, so a keyboard swipe ends one
        ' interval after its sentinel. In serial mode the 200 ms ticks add up to 200, 400 and then
        ' 600, so the third tick passes the 500 limit.
        If IsNothing(m_objSerialCom) OrElse m_dblTotalReadTimeOut >= READ_TIMEOUT_MILSEC Then
            Dim boolStopProcess As Boolean
            RaiseEvent SwipeComplete(m_strValueRead, boolStopProcess)
            m_strValueRead = ""
            m_boolManual = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
        ' Setting DialogResult above closes a modal form, so the form may already be disposed
        ' here, and any error on restart is swallowed.
        Try
            If Not Me.IsDisposed AndAlso Not IsNothing(m_objSerialCom) Then
                tmrProgressUpdate.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub cmd_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub txt_card_no_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_card_no.KeyPress


        ' Enter (13) moves on to the expiry box when it is shown, and otherwise submits.
        If Asc(e.KeyChar) = 13 Then
            If msk_exp_dt.Visible = True Then
                msk_exp_dt.Focus()
            Else
                cmd_ok.PerformClick()
            End If
        End If
        ' The first digit typed reveals the expiry fields, unless the form was opened for a
        ' non-card type.
        If m_boolNonCdType = False AndAlso Char.IsNumber(e.KeyChar) Then
            msk_exp_dt.Visible = True
            lbl_exp_dt.Visible = True
        End If
    End Sub
    Private Sub ScanForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        ' For example, the keys 1, %, B leave the buffer as 1, then %, then %B, and whitespace is
        ' never stored.
        If Char.IsWhiteSpace(e.KeyChar) = False Then
            If Not (m_strValueRead.StartsWith("%") OrElse m_strValueRead.StartsWith(";")) Then
                m_strValueRead = ""
            End If
            m_strValueRead &= e.KeyChar
        End If
        ' Percent and semicolon are the track 1 and track 2 start sentinels, so input counts as a
        ' swipe from the first of them on; before one, the buffer keeps only the latest key. Marking
        ' the key handled keeps reader data out of the focused box.
        If m_strValueRead.ToUpper.StartsWith("%") OrElse m_strValueRead.ToUpper.StartsWith(";") Then
            e.Handled = True
            ' In serial mode the constructor has already made the timer, so the keyboard path
            ' never replaces it, only starts it.
            If tmrProgressUpdate Is Nothing Then
                tmrProgressUpdate = New System.Timers.Timer(READ_TIMEOUT_MILSEC)
                tmrProgressUpdate.SynchronizingObject = Me
            End If
            tmrProgressUpdate.Start()
        End If

    End Sub

    Private Sub msk_exp_dt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles msk_exp_dt.KeyPress
        m_boolManual = True
        ' Enter submits only when the expiry text is four characters long.
        If Asc(e.KeyChar) = 13 AndAlso msk_exp_dt.Text.Length = 4 Then
            cmd_ok.PerformClick()
        End If
    End Sub

    Private Sub msk_exp_dt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles msk_exp_dt.TextChanged
        m_boolManual = True
    End Sub

    Private Sub cmd_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_ok.Click
        ' OK is refused, and focus is moved, until the expiry has four characters and, where
        ' required, a card number is present.
        If msk_exp_dt.Visible = True AndAlso msk_exp_dt.Text.Trim.Length <> 4 Then
            msk_exp_dt.Focus()
            Exit Sub
        End If

        If (m_boolNonCdType OrElse msk_exp_dt.Visible) AndAlso txt_card_no.Text.Trim.Length = 0 Then
            txt_card_no.Focus()
            Exit Sub
        End If

        ' This overwrites any flag set by the expiry box handlers, so the entry counts as manual
        ' only when a card number was typed.
        m_boolManual = (txt_card_no.Text.Trim.Length > 0)


        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub KeyPad_KeyReceived(ByVal key As String)
        ' Keypad keys reach only a focused TextBox or MaskedTextBox, and are ignored when anything
        ' else has focus.
        If TypeOf (Me.ActiveControl) Is TextBox OrElse TypeOf (Me.ActiveControl) Is MaskedTextBox Then
            Select Case key.ToUpper
                Case "CLR"
                    Me.ActiveControl.Text = String.Empty
                Case "BKSP"
                    If Me.ActiveControl.Text.Length > 0 Then
                        Me.ActiveControl.Text = Me.ActiveControl.Text.Substring(0, Me.ActiveControl.Text.Length - 1)
                    End If
                Case Else
                    ' A box showing 0.00 is treated as a placeholder, so the first key replaces it
                    ' instead of being appended.
                    If Me.ActiveControl.Text = "0.00" Then
                        Me.ActiveControl.Text = key
                    Else
                        Me.ActiveControl.Text = Me.ActiveControl.Text + key
                    End If
            End Select

        End If
    End Sub
    Protected Overrides Sub OnMove(ByVal e As System.EventArgs)
        MyBase.OnMove(e)
        PositionKeypad()
        Activate()
    End Sub

    ''' <summary>
    ''' Keeps the keypad against the form's right edge, level with its top, and is called again
    ''' whenever the form moves.
    ''' </summary>
    Private Sub PositionKeypad()
        keypad.Location = New Point(Me.Location.X + Me.Width, Me.Location.Y)
    End Sub


End Class
