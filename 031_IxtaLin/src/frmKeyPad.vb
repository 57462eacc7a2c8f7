''' <summary>
''' Shows an on-screen keypad that raises KeyPress with the clicked button's caption, leaving the
''' subscriber to interpret digits, decimal, backspace and clear.
''' </summary>
Public Class frmKeyPad
    Public Delegate Sub OnKeyPress(ByVal key As String)

    Public Event KeyPress As OnKeyPress

    Private Sub KeyPress_Click(ByVal sender As Windows.Forms.Button, ByVal e As System.EventArgs) Handles button_1.Click, button_2.Click, button_3.Click, button_4.Click, button_5.Click, button_6.Click, button_7.Click, button_8.Click, button_9.Click, button_0.Click, button_Decimal.Click, button_Bksp.Click, button_Clear.Click
        ' Subscribers tell keys apart only by caption text, so renaming a button's caption changes
        ' the key string received.
        RaiseEvent KeyPress(sender.Text)
    End Sub
End Class
