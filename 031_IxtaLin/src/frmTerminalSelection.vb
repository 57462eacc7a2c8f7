''' <summary>
''' A modal dialog that loads a comma-separated string of terminal ids into a checked list and
''' returns the checked ones as a comma-separated string. SelectTerminals is the entry point. It
''' assigns TerminalIds, which reloads the list, and shows the dialog. It reads SelectedTerminals
''' only when the result is OK and returns an empty string otherwise. The constructor attaches the
''' button handlers, and the OK button asks for confirmation before the dialog closes.
''' </summary>
Public Class frmTerminalSelection

    Public ReadOnly Property SelectedTerminals() As String
        Get
            Return GetSelectedTerminals()
        End Get
    End Property

    Public WriteOnly Property TerminalIds() As String
        Set(value As String)
            LoadTerminals(value)
        End Set
    End Property

    Public Sub New()

        InitializeComponent()
        SubscribeEvents()

    End Sub

    ''' <summary>
    ''' The result is read inside the Using block, before the form is disposed.
    ''' </summary>
    Public Shared Function SelectTerminals(owner As Form, terminalIds As String) As String
        Using TerminalSelector As New frmTerminalSelection
            TerminalSelector.TerminalIds = terminalIds
            If (DialogResult.OK = TerminalSelector.ShowDialog(owner)) Then
                Return TerminalSelector.SelectedTerminals

            Else
                Return String.Empty

            End If
        End Using
    End Function

    ''' <summary>
    ''' A Yes answer sets OK and closes the form. A No answer resets DialogResult to None, which
    ''' keeps the dialog open so the user can change the selection.
    ''' </summary>
    Friend Sub ConfirmSelections()

        If MsgBoxResult.No <> MsgBox("Batch Close selected terminals?", MsgBoxStyle.YesNo, "Confirm") Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If

    End Sub

    Friend Sub DeselectAllTerminals()

        For index As Integer = 0 To checkedListBox_Terminals.Items.Count - 1
            checkedListBox_Terminals.SetItemCheckState(index, CheckState.Unchecked)
        Next

    End Sub

    ''' <summary>
    ''' Each checked entry is prefixed with a comma, and the leading comma is trimmed. For example,
    ''' checked "T1" and "T3" build ",T1,T3", which is returned as "T1,T3". With nothing checked the
    ''' result is empty, the same as a cancelled dialog.
    ''' </summary>
    Friend Function GetSelectedTerminals() As String

        Dim selectedTerminals As String = String.Empty
        For Each terminal As String In checkedListBox_Terminals.CheckedItems
            selectedTerminals += String.Format(",{0}", terminal)
        Next

        Return selectedTerminals.Trim(New Char() {","c})

    End Function

    ''' <summary>
    ''' The list is cleared first, so each assignment replaces it. Empty entries are dropped, so
    ''' "A,,B," loads A and B. Spaces are kept, so " B" stays as it is.
    ''' </summary>
    Friend Sub LoadTerminals(terminals As String)

        checkedListBox_Terminals.Items.Clear()
        Dim theTerminals As String() = terminals.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        For Each terminal As String In theTerminals
            checkedListBox_Terminals.Items.Add(terminal)
        Next

    End Sub

    Friend Sub SelectAllTerminals()

        For index As Integer = 0 To checkedListBox_Terminals.Items.Count - 1
            checkedListBox_Terminals.SetItemCheckState(index, CheckState.Checked)
        Next

    End Sub

    ''' <summary>
    ''' The handlers are lambdas attached once per instance and never removed.
    ''' </summary>
    Private Sub SubscribeEvents()

        AddHandler Me.button_OK.Click, Sub(sender, e)
                                           ConfirmSelections()
                                       End Sub
        AddHandler Me.button_SelectAll.Click, Sub(sender, e)
                                                  SelectAllTerminals()
                                              End Sub
        AddHandler Me.button_SelectNone.Click, Sub(sender, e)
                                                   DeselectAllTerminals()
                                               End Sub

    End Sub


End Class
