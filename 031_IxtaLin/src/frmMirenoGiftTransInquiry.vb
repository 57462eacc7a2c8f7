''' <summary>
''' OK button sets DialogResult, which closes the form when shown with ShowDialog and returns OK to
''' the caller.
''' </summary>
Public Class frmMirenoGiftTransInquiry

    Private Sub cmd_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_ok.Click
        DialogResult = DialogResult.OK
    End Sub
End Class
