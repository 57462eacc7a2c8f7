''' <summary>
''' Lets the user pick from a list: a click triggers the OK button, Enter sets DialogResult to OK,
''' and the first item is preselected when the form is shown with a non-empty list.
''' </summary>
Friend Class frmSelectFromList

    Private Sub lst_select_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lst_select.Click
        cmd_ok.PerformClick()
    End Sub

    Private Sub lst_select_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lst_select.KeyPress
        If e.KeyChar = Chr(13) Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub frmSelectFromList_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If lst_select.Items.Count > 0 Then
            lst_select.SelectedIndex = 0
        End If
    End Sub

End Class
