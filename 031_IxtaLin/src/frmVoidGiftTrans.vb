''' <summary>
''' Collects the details of a void in a dialog: a POS transaction number, a link number and an
''' amount, which callers read through read-only properties. The constructor wires the Cancel and
''' Void buttons. Void checks in order and stops with a message at the first failure. The POS number
''' must parse as an Integer, the trimmed link number must have at least 13 characters, and the
''' amount must parse as a Double. The amount is stored in hundredths, so 4.50 becomes 450, and the
''' dialog then closes with OK.
''' </summary>
Public Class frmVoidGiftTrans
    Private _amount As Integer = 0
    Private _renvoliaTransId As String = String.Empty
    Private _posTransId As Integer = 0

    Public ReadOnly Property Amount() As Integer
        Get
            Return _amount
        End Get
    End Property

    Public ReadOnly Property RenvoliaTransId() As String
        Get
            Return _renvoliaTransId
        End Get
    End Property

    Public ReadOnly Property POSTransId() As Integer
        Get
            Return _posTransId
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        SubscribeEvents()
    End Sub

    Private Sub CancelVoid()
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub SubscribeEvents()
        AddHandler button_Cancel.Click, Sub(sender, eventArgs) CancelVoid()
        AddHandler button_Void.Click, Sub(sender, eventArgs) VoidTrans()
    End Sub

    Private Sub VoidTrans()
        _renvoliaTransId = textbox_RenvoliaTransId.Text.Trim()

        If Not Integer.TryParse(textbox_POSTransId.Text, _posTransId) Then
            MsgBox("Please enter a valid POS Transaction Number")
            Return
        End If

        If StringClassExtension.IsNullOrWhiteSpace(RenvoliaTransId) OrElse Not RenvoliaTransId.Length >= 13 Then
            MsgBox("Link # is required")
            Return
        End If

        Dim amountValue As Double
        If Not Double.TryParse(textBox_Amount.Text, amountValue) Then
            MsgBox("Please enter a valid Amount")
            Return
        End If

        _amount = CInt(Math.Round(amountValue * 100))
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
