Friend Class frmMsgBoxPro

    'Custom message box (pro), allows you to specify all the properties of a message box
    'On top of that, you can set a timeout on it, and return a default value when the timeout occurs
    'Multiple timeout gui effects are available

#Region "  Vars  "

    'Parameters are as follows:
    '           1)strMessage -- Holds the msgbox messagetext
    '           2)intButtons -- An enumerated type. Holds the buttons to be displayed on the messagebox
    '           3)intIcon -- An enumerated type. Holds the icon to be displayed on the messagebox
    '           4)intDefault -- An enumerated type. Holds the default button to be set to focus when the msgbox shows up.
    '           5)intTimeout -- Holds the msgbox timeout value, 0 for no timeout. Script engines etc should never set it to 0
    '           6)enumGUIStyle -- Defines what GUI feedback to give the user upon timeout. Consists of 3 flags bitwise ORed.
    '                           a)Beeping -- Beeps using the speaker every time the timeout decreases one
    '                           b)Flashing -- Makes the message text flash every time the timeout decreases by one
    '                           c)TopMost -- Forces the message box to show atop any other application on the Windows desktop
    '           7)boolHasNoButton -- Shows the message box without any buttons
    '           8)boolCriticalMsgStyle -- Sets the message box to a critical message style. The message text is in bigger font
    '                                    and the OK button will be larger. To avoid UI text collision, never feed a long string to the
    '                                    strMessage paremeter when this parameter is set to true.
    '           9)strOKButtonText -- Customizes the text to be displayed on a message box that has an OK button

    Friend strMessage As String
    Friend intButtons As MessageBoxButtons
    Friend intIcon As MessageBoxIcon
    Friend intDefault As MessageBoxDefaultButton
    Friend intTimeout As Integer = 0
    Friend enumGuiStyle As Integer = 0
    Friend boolHasNoButton As Boolean = False
    Friend boolCriticalMsgStyle As Boolean = False
    Friend strOKButtonText As String = String.Empty
    Private strCaption As String = "Renvolia"
    Private intButtonCount As Integer
    Private dtStartTime As DateTime
    Private blnPainted As Boolean
    Private m_intDefaultMsgReturnVal As DialogResult
    ''' <summary>
    ''' Maps a button's Name to the DialogResult that Button_Click returns.
    ''' </summary>
    Private m_objButtonAttr As New Dictionary(Of String, System.Windows.Forms.DialogResult)

#End Region

    Enum GUIStyle
        None = 0
        Beeping = 1
        Flashing = 2
        TopMost = 4
        ''' <summary>
        ''' Every bit is set, so each flag test against enumGuiStyle passes.
        ''' </summary>
        AllOptions = Integer.MaxValue
    End Enum

    ''' <summary>
    ''' Looks for enumGuiStyle that add no timeout effect: eOffice is the plain form as designed.
    ''' </summary>
    Enum MsgBoxGuiStyleEnum
        eOffice = GUIStyle.None
    End Enum

#Region "  Constants  "
    Private Const BUTTON_GAP As Integer = 4         'Pixel gap between two buttons
    Private Const SCRN_EDGE_BORDER As Integer = 16        'Pixel gap between screen edge and buttons
#End Region

#Region "  Construct  "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.intButtons = MessageBoxButtons.OK
        Me.intIcon = MessageBoxIcon.None
        Me.intDefault = MessageBoxDefaultButton.Button1
        Me.intTimeout = 0
    End Sub
#End Region

#Region "  Form Events  "
    Private Sub frmMsgBoxPro_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Me.boolHasNoButton = True Then
            Me.intButtons = MessageBoxButtons.OK
            ' A count of 0 makes RePositionButtons hide all three buttons.
            Me.intButtonCount = 0
            Me.m_intDefaultMsgReturnVal = DialogResult.OK
            Me.lblMessage.Font = New Font(lblMessage.Font.Name, 14, FontStyle.Bold)
        Else
            If Me.boolCriticalMsgStyle Then
                Me.lblMessage.Font = New Font(lblMessage.Font.Name, 14, FontStyle.Bold)
            End If

            'Configure the buttons
            Select Case Me.intButtons
                Case MessageBoxButtons.OK
                    Me.ConfigureOK()
                    Me.intButtonCount = 1
                    ' m_intDefaultMsgReturnVal is the answer given when the timeout expires.
                    Me.m_intDefaultMsgReturnVal = DialogResult.OK

                Case MessageBoxButtons.OKCancel
                    Me.ConfigureOK()
                    Me.ConfigureCancel()
                    Me.intButtonCount = 2
                    Me.m_intDefaultMsgReturnVal = DialogResult.Cancel

                Case MessageBoxButtons.RetryCancel
                    Me.ConfigureRetry()
                    Me.ConfigureCancel()
                    Me.intButtonCount = 2
                    Me.m_intDefaultMsgReturnVal = DialogResult.Cancel

                Case MessageBoxButtons.YesNo
                    Me.ConfigureYes()
                    Me.ConfigureNo()
                    Me.intButtonCount = 2
                    Me.m_intDefaultMsgReturnVal = DialogResult.No

                Case MessageBoxButtons.YesNoCancel
                    Me.ConfigureYes()
                    Me.ConfigureNo()
                    ' Yes and No take the first two slots, so Cancel moves to Button3.
                    Me.ConfigureCancel(True)
                    Me.intButtonCount = 3
                    Me.m_intDefaultMsgReturnVal = DialogResult.Cancel

                Case MessageBoxButtons.AbortRetryIgnore
                    Me.ConfigureAbort()
                    ' Abort takes Button1, so Retry moves to Button2.
                    Me.ConfigureRetry(True)
                    Me.ConfigureIgnore()
                    Me.intButtonCount = 3
                    Me.m_intDefaultMsgReturnVal = DialogResult.Retry

                Case Else
                    ' Raised from Load, so an unsupported button value stops the form from
                    ' showing.
                    Throw New Exception("Unknown message box button parameter")

            End Select

            'Configure default button
            Select Case Me.intDefault
                Case MessageBoxDefaultButton.Button1
                    Me.ActiveControl = Me.Button1
                Case MessageBoxDefaultButton.Button2
                    Me.ActiveControl = Me.Button2
                Case MessageBoxDefaultButton.Button3
                    Me.ActiveControl = Me.Button3
            End Select
        End If

        'Put the message text on the label
        Me.lblMessage.Text = Me.strMessage

        'Set the proper icon
        Select Case Me.intIcon
            Case MessageBoxIcon.Stop
                Me.PictureBox1.Image = Me.ImageList1.Images(0)
            Case MessageBoxIcon.Exclamation
                Me.PictureBox1.Image = Me.ImageList1.Images(1)
            Case MessageBoxIcon.Information
                Me.PictureBox1.Image = Me.ImageList1.Images(2)
            Case MessageBoxIcon.Question
                Me.PictureBox1.Image = Me.ImageList1.Images(3)
        End Select

        'Does the window needs to show up atop in the Windows desktop?
        If (Me.enumGuiStyle And GUIStyle.TopMost) = GUIStyle.TopMost Then
            Me.TopMost = True
        Else
            Me.TopMost = False
        End If

        'Set the timeout timer going
        If Me.intTimeout > 0 Then
            Me.Timer1.Enabled = True
            ' The timeout is counted from Load, not from when the form first paints.
            Me.dtStartTime = DateTime.Now
        Else
            Me.Timer1.Enabled = False
        End If

        'Save the caption text
        Me.strCaption = Me.Text
        ' Cleared so the first Paint does the sizing.
        Me.blnPainted = False
    End Sub

    Private Sub frmMsgBoxPro_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Taken before the form is resized, so it holds the space below the label (buttons plus
        ' window chrome) at its designer size.
        Dim intButtonHeight As Integer = Me.Height - Me.lblMessage.Height
        ' The resize runs only on the first paint. Changing Width and Height raises Paint again,
        ' and this guard stops that from resizing a second time.
        If Me.blnPainted Then
            Return
        Else
            'Do the resizing thing
            'The label's AutoSize does not resize the window, so the sizes are worked out here.

            'Let the label measures its text
            Me.lblMessage.AutoSize = True

            'Get width
            Me.Width = Math.Max(SCRN_EDGE_BORDER + (Me.intButtonCount * (Me.Button1.Width + BUTTON_GAP)), Math.Min(Me.lblMessage.Width + 110, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - 50))

            'Get height
            'The second part of the statement depends on the button style
            Dim lblSize As SizeF
            Using g As Graphics = Me.lblMessage.CreateGraphics()
                lblSize = g.MeasureString(Me.lblMessage.Text, Me.lblMessage.Font, Me.lblMessage.Width)
            End Using
            ' With no buttons, the caption height takes the place of the button area.
            If Me.boolHasNoButton Then
                Me.Height = Me.lblMessage.Height + lblSize.ToSize.Height + 10 + SystemInformation.CaptionHeight
            Else
                Me.Height = Me.lblMessage.Height + lblSize.ToSize.Height + intButtonHeight + 10
            End If

            'Screen centering
            Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2)
            Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2)

            'Position the buttons
            Me.RePositionButtons()
            Me.blnPainted = True
        End If
    End Sub
#End Region

#Region "  Private Methods  "
    Private Sub ConfigureOK()
        'Configure the OK button
        If String.IsNullOrEmpty(Me.strOKButtonText) Then
            Me.Button1.Text = "O&k"
        Else
            Me.Button1.Text = Me.strOKButtonText
        End If

        If Me.boolCriticalMsgStyle Then
            Me.Button1.Font = New Font(Me.Button1.Font.Name, 14, FontStyle.Bold)
            ' The OK button grows from 80x24 to 120x36. Button1.Width also drives the row width in
            ' Paint and RePositionButtons.
            Me.Button1.Width = CInt(Me.Button1.Width * 1.5)
            Me.Button1.Height = CInt(Me.Button1.Height * 1.5)
        End If

        ' Dictionary.Add throws if a button name is already mapped. Each layout must therefore
        ' give each button at most one result.
        Me.m_objButtonAttr.Add(Me.Button1.Name, DialogResult.OK)
    End Sub

    Private Sub ConfigureCancel(Optional ByVal blnThirdPosition As Boolean = False)
        'Configure the CANCEL button
        If blnThirdPosition Then
            Me.Button3.Text = "Cance&l"
            Me.m_objButtonAttr.Add(Me.Button3.Name, DialogResult.Cancel)
        Else
            Me.Button2.Text = "Cance&l"
            Me.m_objButtonAttr.Add(Me.Button2.Name, DialogResult.Cancel)
        End If
    End Sub

    Private Sub ConfigureYes()
        Me.Button1.Text = "&Yes"
        Me.m_objButtonAttr.Add(Me.Button1.Name, DialogResult.Yes)
    End Sub

    Private Sub ConfigureNo()
        Me.Button2.Text = "&No"
        Me.m_objButtonAttr.Add(Me.Button2.Name, DialogResult.No)
    End Sub

    Private Sub ConfigureRetry(Optional ByVal blnSecondPosition As Boolean = False)
        If blnSecondPosition Then
            Me.Button2.Text = "&Retry"
            Me.m_objButtonAttr.Add(Me.Button2.Name, DialogResult.Retry)
        Else
            Me.Button1.Text = "&Retry"
            Me.m_objButtonAttr.Add(Me.Button1.Name, DialogResult.Retry)
        End If
    End Sub

    Private Sub ConfigureAbort()
        Me.Button1.Text = "&Abort"
        Me.m_objButtonAttr.Add(Me.Button1.Name, DialogResult.Abort)
    End Sub

    Private Sub ConfigureIgnore()
        Me.Button3.Text = "&Ignore"
        Me.m_objButtonAttr.Add(Me.Button3.Name, DialogResult.Ignore)
    End Sub

    ''' <summary>
    ''' Lays out only as many buttons as intButtonCount and hides the rest.
    ''' </summary>
    Private Sub RePositionButtons()
        Dim intDistance As Integer = Me.intButtonCount * (Me.Button1.Width + BUTTON_GAP)
        ' Centres the button row using the width already set in Paint. For example, Width 344 with
        ' two 80 px buttons gives a distance of 168, so Left = 8 + (344 - 16 - 168) / 2 = 88.
        Me.Button1.Left = CInt(8 + (Me.Width - SCRN_EDGE_BORDER - intDistance) / 2)
        Select Case Me.intButtonCount
            Case 0
                Me.Button1.Visible = False
                Me.Button2.Visible = False
                Me.Button3.Visible = False
            Case 1
                Me.Button2.Visible = False
                Me.Button3.Visible = False
            Case 2
                ' Buttons sit 2 px apart here, not BUTTON_GAP apart.
                Me.Button2.Left = Me.Button1.Left + Me.Button1.Width + 2
                Me.Button3.Visible = False
            Case 3
                Me.Button2.Left = Me.Button1.Left + Me.Button1.Width + 2
                Me.Button3.Left = Me.Button2.Left + Me.Button2.Width + 2
        End Select
    End Sub
#End Region

#Region " Timer Ticking/Events "
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'When the timer ticks, decrement timeout value. When it reaches timeout
        'value, send msgbox a closing command, and set its return to the default value
        'Before timeout, set UI changes according to givens of enumGUIStyle

        Dim datestamp As DateTime = DateTime.Now
        Static seconds As Integer = CInt(Me.intTimeout / Me.Timer1.Interval)
        ' intTimeout is in seconds and is measured from dtStartTime, not by counting ticks. With a
        ' 1000 ms interval and intTimeout = 5, the box closes on the first tick after five seconds
        ' have passed. Setting DialogResult on a modal form closes it.
        If Me.dtStartTime.AddSeconds(Me.intTimeout).CompareTo(datestamp) < 0 Then
            'The message box should close itself
            Me.DialogResult = m_intDefaultMsgReturnVal
        End If

        ' Errors from the visual effects are swallowed so the timer keeps ticking.
        Try
            seconds -= 1

            'Process GUI action
            If (Me.enumGuiStyle And GUIStyle.Beeping) = GUIStyle.Beeping Then 'Beep
                Beep()
            End If
            If (Me.enumGuiStyle And GUIStyle.Flashing) = GUIStyle.Flashing Then 'Flash
                ' The colour alternates between black and red on each tick. Any colour other than
                ' black is set to black.
                If Me.lblMessage.ForeColor = Color.Black Then
                    Me.lblMessage.ForeColor = Color.Red
                Else
                    Me.lblMessage.ForeColor = Color.Black
                End If
                ' Repaints at once instead of waiting for the next paint message.
                Me.lblMessage.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "  Button Events  "
    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click, Button2.Click, Button3.Click
        'Relay the message value back to the caller
        Try
            ' A button with no entry in the map leaves DialogResult unchanged, so the box stays
            ' open.
            Me.DialogResult = Me.m_objButtonAttr(DirectCast(sender, Control).Name)
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
