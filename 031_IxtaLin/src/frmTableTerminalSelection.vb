''' <summary>
''' A selection dialog whose list, lst_table, can be limited to one checked item at a time. OK and
''' Cancel only set DialogResult, and the two bulk buttons tick or untick every row. When
''' AllowSingleCheckedOnly is true at the moment the form is shown, the Shown handler attaches
''' lst_table_ItemChecked, and FormClosed detaches it under the same test.
''' </summary>
Friend Class frmTableTerminalSelection

    ''' <summary>
    ''' Read only in the Shown and FormClosed handlers, so it must be set before the form is shown
    ''' to have any effect.
    ''' </summary>
    Private m_boolAllow1CheckedOnly As Boolean = False

    Friend Property AllowSingleCheckedOnly() As Boolean
        Get
            Return m_boolAllow1CheckedOnly
        End Get
        Set(ByVal value As Boolean)
            m_boolAllow1CheckedOnly = value
        End Set
    End Property

    Private Sub cmd_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_cancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    Private Sub cmd_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_ok.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    ''' <summary>
    ''' Not bound by Handles; it is attached only in single-check mode. When an item becomes
    ''' checked, every other checked item is unchecked. The loop runs backwards because each uncheck
    ''' removes an entry from CheckedItems, which would shift the indices of a forward walk.
    ''' </summary>
    Private Sub lst_table_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs)

        If lst_table.Items(e.Item.Index).Checked = True Then
            For intITem As Integer = lst_table.CheckedItems.Count - 1 To 0 Step -1
                If lst_table.CheckedItems(intITem).Index = e.Item.Index Then
                Else
                    lst_table.CheckedItems(intITem).Checked = False
                End If
            Next
        End If

    End Sub

    Private Sub frmTableTerminalSelection_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If m_boolAllow1CheckedOnly Then
            RemoveHandler lst_table.ItemChecked, AddressOf lst_table_ItemChecked
        End If
    End Sub

    Private Sub frmTableTerminalSelection_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        If m_boolAllow1CheckedOnly Then
            AddHandler lst_table.ItemChecked, AddressOf lst_table_ItemChecked
        End If
    End Sub

    ''' <summary>
    ''' In single-check mode each row checked here makes the ItemChecked handler uncheck the earlier
    ''' ones, so only the last row stays checked.
    ''' </summary>
    Private Sub cmd_sel_all_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_sel_all.Click

        Try

            For intCount As Integer = 0 To lst_table.Items.Count - 1

                lst_table.Items(intCount).Checked = True

            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Although it is named for a button called cmd_desel, it handles cmd_del_sel. In single-check
    ''' mode the ItemChecked handler skips these rows, because each one ends up unchecked.
    ''' </summary>
    Private Sub cmd_desel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_del_sel.Click

        Try

            For intCount As Integer = 0 To lst_table.Items.Count - 1

                lst_table.Items(intCount).Checked = False

            Next

        Catch ex As Exception

        End Try

    End Sub

End Class
