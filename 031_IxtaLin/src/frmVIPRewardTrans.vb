' Runs a dialog whose on-screen keypad types into the focused text box, and reports the card
' number box's contents as an Amount in hundredths. When the dialog is shown, the keypad is placed
' against its right edge, hooked to KeyPad_KeyReceived and displayed. Moving the dialog places the
' keypad there again. OK closes the dialog only when the card number box holds non-blank text.
Option Compare Text

Public Class frmVIPRewardTrans

    Dim keypad As New frmKeyPad

    Public ReadOnly Property Amount() As Integer
        Get
            ' The text is parsed as a Double and rounded after multiplying by 100, so "12.345"
            ' gives 1234.5, which Math.Round takes to the even 1234. Zero, negative or unparsable
            ' text returns 0. A value beyond the Integer range makes the Integer parse fail,
            ' leaving 0.
            Dim amt_val As Double = 0
            Dim amt As Integer = 0
            Double.TryParse(txt_card_no.Text.Trim(), amt_val)
            If (amt_val > 0) Then
                Integer.TryParse(CStr(Math.Round(amt_val * 100)), amt)
            Else
                Return 0
            End If
            Return amt
        End Get
    End Property

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        PositionKeypad()
        AddHandler keypad.KeyPress, AddressOf KeyPad_KeyReceived
        keypad.Show()
        ' Focus comes back to this dialog after the keypad opens, so a text box here stays the
        ' ActiveControl that receives the keys.
        Activate()
    End Sub


    Private Sub cmd_cancel_Click(sender As Object, e As EventArgs) Handles cmd_cancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub cmd_ok_Click(sender As Object, e As EventArgs) Handles cmd_ok.Click
        If txt_card_no.Text.Trim().Length = 0 Then
            txt_card_no.Focus()
            Return
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub KeyPad_KeyReceived(ByVal key As String)
        ' Keys are applied only when a TextBox or MaskedTextBox has focus; otherwise they are
        ' dropped.
        If TypeOf (Me.ActiveControl) Is TextBox OrElse TypeOf Me.ActiveControl Is MaskedTextBox Then
            Select Case key.ToUpper()
                Case "CLR"
                    Me.ActiveControl.Text = String.Empty
                    Exit Select
                Case "BKSP"
                    ' The length check stops Substring from failing on an already empty box.
                    If Me.ActiveControl.Text.Length > 0 Then Me.ActiveControl.Text = Me.ActiveControl.Text.Substring(0, Me.ActiveControl.Text.Length - 1)
                    Exit Select
                Case Else

                    ' A "0.00" placeholder is replaced by the first key instead of being appended
                    ' to.
                    If Me.ActiveControl.Text = "0.00" Then
                        Me.ActiveControl.Text = key
                    Else
                        Me.ActiveControl.Text = Me.ActiveControl.Text + key
                    End If

                    Exit Select
            End Select
        End If
    End Sub

    Protected Overrides Sub OnMove(e As EventArgs)
        MyBase.OnMove(e)
        PositionKeypad()
        Activate()
    End Sub


    Private Sub PositionKeypad()
        keypad.Location = New Point(Me.Location.X + Me.Width, Me.Location.Y)
    End Sub
End Class
