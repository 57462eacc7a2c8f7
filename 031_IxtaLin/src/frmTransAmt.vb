Option Compare Text

Friend Class frmTransAmt
    Inherits System.Windows.Forms.Form
    ''' <summary>Maximum amount allowed on the card</summary>
    Dim m_decMaxAmt As Decimal
    ''' <summary>Virtual keypad</summary>
    Dim keypad As New frmKeyPad()
    ''' <summary>numeric amount Textbox routine</summary>
    ''' <param name="sender">Who sent it</param>
    ''' <param name="e">Keypress details</param>
    ''' <remarks></remarks>
    Private Sub txt_trans_amt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_total_trans_amt.KeyPress, txt_sale_amt.KeyPress, txt_cshbck_amt.KeyPress, txt_current_bal.KeyPress
        Dim tBox As TextBox = DirectCast(sender, TextBox)

        Dim txt_string As String = tBox.Text
        Dim aChar As Integer

        Try
            If Not Char.IsControl(e.KeyChar()) Then
                ' A fully selected box is about to be replaced, so the point and length checks
                ' treat it as empty and see the new text, not the old.
                If tBox.SelectedText.Length() = txt_string.Length() Then
                    txt_string = ""
                End If
                aChar = Asc(e.KeyChar())

                Select Case aChar
                    Case 42 'The * sign
                        e.Handled = True
                    Case Asc(".")
                        e.Handled = txt_string.IndexOf(".") >= 0
                    Case 48 To 57  'numbers
                        ' Once only three characters of room are left and there is no point yet,
                        ' the digit is swallowed and replayed after a "." so the last three places
                        ' always hold ".dd". With MaxLength 8, typing 6 after "12345" gives
                        ' "12345.6". The replayed keys pass through this same handler.
                        If (txt_string.Length() + 3) >= tBox.MaxLength AndAlso (tBox.Text.IndexOf(".") < 0) Then

                            e.Handled = True
                            SendKeys.Send(".")
                            SendKeys.Send(e.KeyChar().ToString())
                            SendKeys.Flush()
                            Exit Select
                        End If
                        If tBox.SelectionStart() = txt_string.Length() Then
                            txt_string &= e.KeyChar().ToString()
                        Else
                            ' Builds the text as it will read after the caret insert, so the
                            ' two-decimal and length rules judge the result.
                            txt_string = txt_string.Substring(0, tBox.SelectionStart()) & e.KeyChar().ToString() & txt_string.Substring(tBox.SelectionStart())
                        End If

                        If txt_string.IndexOf(".") >= 0 Then
                            'Only two digits after the decimal point
                            e.Handled = txt_string.Substring(txt_string.IndexOf(".") + 1).Length() > 2
                        End If
                        If Not e.Handled Then e.Handled = txt_string.Length() > tBox.MaxLength
                    Case Else
                        e.Handled = True
                End Select
            End If
        Catch exc As Exception
        End Try
    End Sub

#Region "Arguments"
    ''' <summary>
    ''' Write-only and zero until set, so set it before showing the dialog.
    ''' </summary>
    Friend WriteOnly Property MaxAmtAllow() As Decimal
        Set(ByVal Value As Decimal)
            m_decMaxAmt = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>Checks the total transaction amount</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txt_trans_amt_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_total_trans_amt.Validating
        Try
            Dim strValue As String = Me.txt_total_trans_amt.Text

            ' A limit of zero or less means no cap in this check.
            If m_decMaxAmt > 0 AndAlso CDec(strValue) > m_decMaxAmt Then
                e.Cancel = True
                MessageBox.Show("This will exceed the available value on the card." & ControlChars.CrLf & "Maximum acceptable value is: " & m_decMaxAmt.ToString("c"), "Maximum amount", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                'Set the cash back
                Dim decCshbck As Decimal = CDec(Me.txt_total_trans_amt.Text) - CDec(Me.txt_sale_amt.Text)
                If decCshbck > 0 Then
                    txt_cshbck_amt.Text = decCshbck.ToString("0.00")
                Else
                    txt_cshbck_amt.Text = "0.00"
                End If
            End If
            ' Reformats even when validation was cancelled. Non-numeric text makes CDec throw, and
            ' the catch then leaves every field as it was and cancels validation, unless the box is
            ' blank: the caller counts a blank total as 0.
            If IsNumeric(strValue) Then
                Me.txt_total_trans_amt.Text = Decimal.Parse(strValue).ToString("0.00")
            End If
        Catch exc As Exception
            e.Cancel = Me.txt_total_trans_amt.Text.Trim <> ""
        End Try
    End Sub
    ''' <summary>Enter moves to the next field - keeps responsive typing</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmTransAmt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Try
            ' The Enter character code equals Keys.Enter, and KeyPreview lets the form see it
            ' first. The Tab moves focus on, which runs the Validating checks.
            If Asc(e.KeyChar()) = Keys.Enter Then
                SendKeys.SendWait("{TAB}")
            End If
        Catch exc As Exception
        End Try
    End Sub
    ''' <summary>Sets focus on the amount to change</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmCardBalance_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Dim showKeyPad As Boolean = True
        If Me.txt_cshbck_amt.CanFocus Then
            Me.txt_cshbck_amt.Focus()
        ElseIf Me.txt_current_bal.CanFocus Then
            Me.txt_current_bal.Focus()
        ElseIf Me.txt_sale_amt.CanFocus Then
            Me.txt_sale_amt.Focus()
        ElseIf Me.txt_total_trans_amt.CanFocus Then
            Me.txt_total_trans_amt.Focus()
        Else
            Me.cmd_ok.Focus()
            showKeyPad = False
        End If

        If showKeyPad Then
            PositionKeypad()
            AddHandler keypad.KeyPress, AddressOf KeyPad_KeyReceived
            keypad.Show()
        End If
        ' Taking activation back after showing the keypad keeps typing in this form.
        Me.Activate()
    End Sub
    ''' <summary>Ensures cashback is not beyond available on card</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txt_cshbck_amt_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_cshbck_amt.Validating
        'sale amount + cashback cannot be greater than available card amount
        Dim cashBack As String = Me.txt_cshbck_amt.Text
        Dim decTotal As Decimal

        Try
            ' Empty or non-numeric cash back counts as zero.
            If Not IsNumeric(cashBack) Then cashBack = "0.00"
            ' With a limit of 100 and a sale of 60, cash back may be at most 40.
            Select Case CDec(cashBack) + CDec(Me.txt_sale_amt.Text)
                Case Is > m_decMaxAmt 'This will exceed the limit 
                    e.Cancel = True
                    MessageBox.Show("This will exceed the available value on the card." & ControlChars.CrLf & "Maximum acceptable cash back amount is: " & (m_decMaxAmt - CDec(Me.txt_sale_amt.Text)).ToString("c"), "Maximum amount", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
            End Select
            decTotal = CDec(Me.txt_sale_amt.Text) + CDec(cashBack)
            Me.txt_total_trans_amt.Text = CStr(decTotal)
            Me.txt_cshbck_amt.Text = Decimal.Parse(cashBack).ToString("0.00")
        Catch
            e.Cancel = True
        End Try
    End Sub
    ''' <summary>Ok Click</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmd_ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd_ok.Click
        ' OK runs the Validating checks before this click, but Cancel skips them.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    ''' <summary>User presses a key on the keypad.</summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Private Sub KeyPad_KeyReceived(ByVal key As String)
        ' Keypad keys set Text directly, which does not raise KeyPress, so the keypress filter
        ' does not apply to them.
        If TypeOf Me.ActiveControl Is TextBox OrElse TypeOf Me.ActiveControl Is MaskedTextBox Then
            Select Case key.ToUpper
                Case "CLR"
                    Me.ActiveControl.Text = String.Empty
                Case "BKSP"
                    If Me.ActiveControl.Text.Length > 0 Then Me.ActiveControl.Text = Me.ActiveControl.Text.Substring(0, Me.ActiveControl.Text.Length - 1)
                Case Else
                    ' "0.00" is treated as a placeholder, and the first keypad key replaces it.
                    If Me.ActiveControl.Text = "0.00" Then
                        Me.ActiveControl.Text = key
                        Exit Select
                    Else
                        Me.ActiveControl.Text = Me.ActiveControl.Text + key
                    End If
            End Select
        End If
    End Sub
    ''' <summary>Moves the keypad together with this form.</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMove(ByVal e As System.EventArgs)
        MyBase.OnMove(e)
        PositionKeypad()
        ' Moving the form moves the keypad, and this keeps the keyboard here.
        Me.Activate()
    End Sub
    ''' <summary>opposite side to main control form</summary>
    ''' <remarks></remarks>
    Private Sub PositionKeypad()
        Me.keypad.Location = New Point(Me.Location.X + Me.Width, Me.Location.Y)
    End Sub
#End Region   
End Class
