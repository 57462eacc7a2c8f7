' A modal dialog that looks up a gift card balance. A digits-only card number is entered, and
' either Enter or the Get Balance button runs GetCardBalance. GetCardBalance asks clsIxtaLin for
' the balance and shows it in currency units with two decimals. Separately, form-level keystrokes
' that begin with % or ; are gathered into a buffer instead of reaching the focused control, and
' the first such key starts a timer.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.IO.Ports


Public Class frmQueryCardBalance

    ''' <summary>
    ''' Shows the dialog modally and on top, then returns the closed instance so the caller can
    ''' still read its state.
    ''' </summary>
    Public Shared Function QueryCardBalance() As frmQueryCardBalance
        'this is used instead of the "new statement" to run the form1 showdialog
        Dim frmReturn As New frmQueryCardBalance
        frmReturn.TopMost = True
        frmReturn.ShowDialog()
        Return frmReturn
    End Function

#Region " Windows Form Designer generated code "

    ' This call is required by the Windows Form Designer.
    Public Sub New()
        MyBase.New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' When boolSerialScan is set, a 200 ms timer is created here, so the key handler's own 500 ms
    ''' timer is never created.
    ''' </summary>
    Public Sub New(ByVal boolSerialScan As Boolean, ByVal boolNonCdType As Boolean)
        MyBase.New()
        InitializeComponent()
        If boolSerialScan Then
            Me.tmrProgressUpdate = New System.Timers.Timer(200)
        End If
        Me.m_boolNonCdType = boolNonCdType
        CheckForIllegalCrossThreadCalls = False
    End Sub

#End Region 'Form Designer bits


#Region " Form Events "

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog opened by QueryCardBalance.
    ''' </summary>
    Private Sub button_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_Close.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

#End Region

    Private Sub GetCardBalance()
        Me.Cursor = Cursors.WaitCursor
        Me.textBox_Balance.Text = String.Empty

        Dim objClsTeldaRa As New clsIxtaLin

        objClsTeldaRa.GiftCardBalance("", Me.textBox_CardNumber.Text)

        Dim dblBalance As Double = 0
        ' A CardBalance that isn't numeric leaves dblBalance at 0, shown as 0.00.
        Double.TryParse(objClsTeldaRa.CardBalance, dblBalance)

        ' Positive amounts arrive in hundredths, so for example 1250 is shown as 12.50.
        If dblBalance > 0 Then dblBalance /= 100

        Me.textBox_Balance.Text = dblBalance.ToString("N2")

        Me.Cursor = Cursors.Default


    End Sub

    Private Sub textBox_CardNumber_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles textBox_CardNumber.KeyPress


        ' Enter runs the lookup and skips the digit filter below.
        If e.KeyChar = Convert.ToChar(Keys.Enter) Then
            Me.GetCardBalance()
            Exit Sub
        End If

        ' Delete (127) and Backspace pass through, and any other non-digit is swallowed.
        If Not e.KeyChar = ChrW(127) AndAlso Not e.KeyChar = Convert.ToChar(Keys.Back) Then
            If Not Char.IsNumber(e.KeyChar) Then
                e.Handled = True
            End If
        End If


    End Sub

    Public Event SwipeComplete(ByVal strValueRead As String, ByRef boolStopProc As Boolean)

    Private Const READ_TIMEOUT_MILSEC As Integer = 500
    Private Const READ_CHAR_INTERVAL_MILISEC As Integer = 100

    Private WithEvents tmrProgressUpdate As System.Timers.Timer
    Private m_dblTotalReadTimeOut As Double
    Private m_boolManual As Boolean = False
    Private m_strValueRead As String = ""
    Private m_boolNonCdType As Boolean
    Private m_objSerialCom As clsSerialPortCom


    Private Sub ScanForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        ' Buffering starts only at a % or ; key and whitespace is never stored, so the keys x, %,
        ' B, 1 leave the buffer as "%B1".
        If Not Char.IsWhiteSpace(e.KeyChar) AndAlso _
                    (m_strValueRead.Length > 0 OrElse e.KeyChar = "%"c OrElse e.KeyChar = ";"c) Then
            m_strValueRead &= e.KeyChar
        End If

        If m_strValueRead.ToUpper.StartsWith("%") OrElse _
                    m_strValueRead.ToUpper.StartsWith(";") Then
            e.Handled = True
            ' The timer is created once, at the first buffered key, unless the constructor already
            ' made one.
            If tmrProgressUpdate Is Nothing Then
                tmrProgressUpdate = New System.Timers.Timer(READ_TIMEOUT_MILSEC)
                tmrProgressUpdate.Start()
            End If
        End If
    End Sub


    Private Sub button_GetBalance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_GetBalance.Click
        Me.GetCardBalance()
    End Sub
End Class
