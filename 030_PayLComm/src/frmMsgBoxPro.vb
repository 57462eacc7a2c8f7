''' <summary>
''' A custom message box form. Callers set the Friend fields (message, button set, icon, default
''' button, timeout in seconds, style flags) before showing it, and Load reads them once. Load maps
''' the button set onto three fixed buttons and fills a name-to-DialogResult table that Button_Click
''' uses. The first Paint sizes and centres the window, then lays out the buttons. When a positive
''' timeout is given, Timer1 ends the dialog with a per-button-set default result and can also beep
''' or flash the message on each tick.
''' </summary>
Friend Class frmMsgBoxPro
    Inherits System.Windows.Forms.Form
    ' constants for message formatting
    Const BUTTON_GAP As Int32 = 4
    ''' <summary>
    ''' Total horizontal margin; RePositionButtons puts half of it on each side.
    ''' </summary>
    Const SCRN_EDGE_BORDER As Int32 = 8 * 2
    ''' <summary>
    ''' Bit flags tested with And against enumGuiStyle. AllOptions sets every bit, so it turns on
    ''' all three behaviours.
    ''' </summary>
    Public Enum GUIStyle
        None = &H0
        Beeping = &H1
        Flashing = &H2
        TopMost = &H4
        AllOptions = &H7FFFFFFF
    End Enum

    Friend strMessage As String
    Friend intButtons As MessageBoxButtons
    Friend intIcon As MessageBoxIcon
    Friend intDefault As MessageBoxDefaultButton
    Friend intTimeout As Int32
    ''' <summary>
    ''' Holds an Or-combination of GUIStyle flags, which is why it is typed as Int32 rather than the
    ''' enum.
    ''' </summary>
    Friend enumGuiStyle As Int32 = GUIStyle.None

    ''' <summary>
    ''' When true, Load ignores intButtons, shows no buttons, enlarges the message to bold 14pt and
    ''' uses OK as the timeout result.
    ''' </summary>
    Friend boolHasNoButton As Boolean
    Private strCaption As String = "Merchant Retail Management System"
    Private intButtonCount As Int32
    Private intStartTime As Int32
    Private blnPainted As Boolean
    ''' <summary>
    ''' The result assigned by Timer1_Tick when the timeout expires; Load chooses it per button set.
    ''' </summary>
    Private m_intDefaultMsgReturnVal As DialogResult
    ''' <summary>
    ''' Keyed by button control Name. Add throws on a duplicate key, so each Configure method may
    ''' register a given button only once per form instance.
    ''' </summary>
    Private m_objButtonAttr As New System.Collections.Generic.Dictionary(Of String, Windows.Forms.DialogResult)

    ''' <summary>
    ''' The defaults give an OK-only, icon-less box with Button1 focused and no timeout.
    ''' </summary>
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

#Region "Configure Buttons"
    Private Sub ConfigureOK()
        Me.Button1.Text = "O&k"
        m_objButtonAttr.Add(Me.Button1.Name, Windows.Forms.DialogResult.OK)
    End Sub
    ''' <summary>
    ''' For YesNoCancel, Cancel takes the third slot because Yes and No fill Button1 and Button2.
    ''' </summary>
    Private Sub ConfigureCancel(Optional ByVal blnThirdPosition As Boolean = False)
        If blnThirdPosition = True Then
            Me.Button3.Text = "Cance&l"
            m_objButtonAttr.Add(Me.Button3.Name, Windows.Forms.DialogResult.Cancel)
        Else
            Me.Button2.Text = "Cance&l"
            m_objButtonAttr.Add(Me.Button2.Name, Windows.Forms.DialogResult.Cancel)
        End If
    End Sub
    Private Sub ConfigureYes()
        Me.Button1.Text = "&Yes"
        m_objButtonAttr.Add(Me.Button1.Name, Windows.Forms.DialogResult.Yes)
    End Sub
    Private Sub ConfigureNo()
        Me.Button2.Text = "&No"
        m_objButtonAttr.Add(Me.Button2.Name, Windows.Forms.DialogResult.No)
    End Sub
    ''' <summary>
    ''' For AbortRetryIgnore, Retry sits between Abort and Ignore, so it goes in Button2.
    ''' </summary>
    Private Sub ConfigureRetry(Optional ByVal blnSecondPosition As Boolean = False)
        If blnSecondPosition = True Then
            Me.Button2.Text = "&Retry"
            m_objButtonAttr.Add(Me.Button2.Name, Windows.Forms.DialogResult.Retry)
        Else
            Me.Button1.Text = "&Retry"
            m_objButtonAttr.Add(Me.Button1.Name, Windows.Forms.DialogResult.Retry)
        End If
    End Sub
    Private Sub ConfigureAbort()
        Me.Button1.Text = "&Abort"
        m_objButtonAttr.Add(Me.Button1.Name, Windows.Forms.DialogResult.Abort)
    End Sub
    Private Sub ConfigureIgnore()
        Me.Button3.Text = "&Ignore"
        m_objButtonAttr.Add(Me.Button3.Name, Windows.Forms.DialogResult.Ignore)
    End Sub
#End Region

    ''' <summary>
    ''' Centres the button row within the form. Example: Width 400 and two buttons 75 wide give a
    ''' row width of 2*(75+4)=158, so Button1.Left = 8+(400-16-158)/2 = 121 and Button2.Left =
    ''' 121+75+2 = 198.
    ''' </summary>
    Private Sub RePositionButtons()
        Dim intTotalButtonsWidth As Int32 = Me.intButtonCount * (Me.Button1.Width + BUTTON_GAP)

        Me.Button1.Left = SCRN_EDGE_BORDER \ 2 + ((Me.Width - SCRN_EDGE_BORDER - intTotalButtonsWidth) / 2)

        Select Case Me.intButtonCount
            ' No buttons are shown when boolHasNoButton is set; the dialog can then close only
            ' through the timeout or the window itself.
            Case 0
                Button1.Visible = False
                Button2.Visible = False
                Button3.Visible = False
            Case 1
                Button2.Visible = False
                Button3.Visible = False
            Case 2
                Me.Button2.Left = Me.Button1.Left + Me.Button1.Width + 2
                Me.Button3.Visible = False

            Case 3
                Me.Button2.Left = Me.Button1.Left + Me.Button1.Width + 2
                Me.Button3.Left = Me.Button2.Left + Me.Button2.Width + 2
        End Select
    End Sub
    ''' <summary>
    ''' Time is counted in seconds since midnight. Adding 86400 handles a timeout that crosses
    ''' midnight. Example: start 100 with a timeout of 5 closes at 106, since it fires only once
    ''' strictly more than intTimeout seconds have passed.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Dim nowSeconds As Int32 = (Now.Hour * 3600) + (Now.Minute * 60) + Now.Second
        If nowSeconds < intStartTime Then nowSeconds += 86400

        If intStartTime + intTimeout < nowSeconds Then
            ' Assigning DialogResult closes a modally shown form.
            DialogResult = m_intDefaultMsgReturnVal
        End If

        ' Any exception from beeping or flashing is swallowed, so a tick never stops the dialog.
        Try
            If (enumGuiStyle And GUIStyle.Beeping) = GUIStyle.Beeping Then       'Beep
                Beep()
            End If

            If (enumGuiStyle And GUIStyle.Flashing) = GUIStyle.Flashing Then      'Flash
                ' Toggles red and black on each tick; a label not starting black is set to black
                ' first.
                If Me.lblMessage.ForeColor = Color.Black Then
                    Me.lblMessage.ForeColor = Color.Red
                Else
                    Me.lblMessage.ForeColor = Color.Black
                End If
                Me.lblMessage.Refresh()
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Every button shares this handler, which looks up the sender's Name. If that name is not in
    ''' the table, the lookup exception is swallowed and the dialog stays open.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click, Button2.Click, Button1.Click
        Try
            DialogResult = m_objButtonAttr.Item(CType(sender, System.Windows.Forms.Control).Name)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub frmMsgBoxPro_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If boolHasNoButton Then
            Me.intButtons = Windows.Forms.MessageBoxButtons.OK
            Me.intButtonCount = 0
            Me.m_intDefaultMsgReturnVal = DialogResult.OK
            Me.lblMessage.Font = New Font(Me.lblMessage.Font.Name, 14, FontStyle.Bold)
        Else

            ' Each case fills the button table, sets intButtonCount (used for layout and width in
            ' Paint), and picks the timeout result.
            Select Case Me.intButtons   'calls the correct button configuration function
                Case MessageBoxButtons.OK

                    Me.ConfigureOK()
                    Me.intButtonCount = 1
                    Me.m_intDefaultMsgReturnVal = DialogResult.OK

                Case MessageBoxButtons.OKCancel

                    Me.ConfigureOK()
                    Me.ConfigureCancel(False)
                    Me.intButtonCount = 2
                    Me.m_intDefaultMsgReturnVal = DialogResult.Cancel
                Case MessageBoxButtons.RetryCancel

                    Me.ConfigureRetry(False)
                    Me.ConfigureCancel(False)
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
                    Me.ConfigureCancel(True)
                    Me.intButtonCount = 3
                    Me.m_intDefaultMsgReturnVal = DialogResult.Cancel
                Case MessageBoxButtons.AbortRetryIgnore
                    Me.ConfigureAbort()
                    Me.ConfigureRetry(True)
                    Me.ConfigureIgnore()
                    Me.intButtonCount = 3
                    Me.m_intDefaultMsgReturnVal = DialogResult.Retry
                Case Else
                    ' An unsupported button set makes Load throw, so the form never displays.
                    Throw New Exception("Unknown message box button parameter")
            End Select

            ' ActiveControl gives the chosen button the initial focus, so Enter activates it.
            Select Case Me.intDefault 'sets the default button according to passed parameter
                Case MessageBoxDefaultButton.Button1
                    Me.ActiveControl = Me.Button1
                Case MessageBoxDefaultButton.Button2
                    Me.ActiveControl = Me.Button2
                Case MessageBoxDefaultButton.Button3
                    Me.ActiveControl = Me.Button3
            End Select
        End If
        Me.lblMessage.Text = Me.strMessage

        ' Maps onto ImageList1 indexes 0 to 3. Aliases with the same enum value (Hand, Stop,
        ' Exclamation, Asterisk) match too. Any other icon leaves PictureBox1 as designed.
        Select Case Me.intIcon
            Case MessageBoxIcon.Error      'usually represents error
                Me.PictureBox1.Image = Me.ImageList1.Images(0)
            Case MessageBoxIcon.Warning   'usually represents warning
                Me.PictureBox1.Image = Me.ImageList1.Images(1)
            Case MessageBoxIcon.Information    'usually represents information
                Me.PictureBox1.Image = Me.ImageList1.Images(2)
            Case MessageBoxIcon.Question 'usually represents question
                Me.PictureBox1.Image = Me.ImageList1.Images(3)
        End Select

        'set the windows form on top.
        If (enumGuiStyle And GUIStyle.TopMost) = GUIStyle.TopMost Then
            MyClass.TopMost = True
        Else
            MyClass.TopMost = False
        End If

        ' Set timeout if passed in
        If intTimeout > 0 Then
            Me.Timer1.Enabled = True
            ' Recorded in the same seconds-since-midnight form that Timer1_Tick compares against.
            Me.intStartTime = (Now.Hour * 3600) + (Now.Minute * 60) + Now.Second
        Else
            Me.Timer1.Enabled = False
        End If

        ' The stored caption is replaced by whatever Text the form has at load.
        strCaption = Text
        ' Resetting this makes the first Paint after Load perform the one-time sizing.
        blnPainted = False
    End Sub
    Private Sub frmMsgBoxPro_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        ' Captured before Height changes: the form height outside the label, which is reused as
        ' the button area.
        Dim intButtonsHeight As Integer = Height - lblMessage.Height

        If Not blnPainted Then
            Me.lblMessage.AutoSize = True
            ' Width is the larger of the button row plus border and the label plus 110, with the
            ' latter capped at screen width minus 50. Example: a label 300 wide with three 75-wide
            ' buttons gives max(16+237, min(410, …)) = 410.
            Me.Width = Math.Max((SCRN_EDGE_BORDER + (Me.intButtonCount * (Me.Button1.Width + BUTTON_GAP))), (Math.Min((Me.lblMessage.Width + 110), (Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - 50))))
            Dim m_sizeChange As SizeF
            Using g As Graphics = Me.lblMessage.CreateGraphics()
                ' Measures the text wrapped at the label's current width to get the extra height
                ' the message needs.
                m_sizeChange = g.MeasureString(Me.lblMessage.Text, Me.lblMessage.Font, lblMessage.Width)
            End Using
            If boolHasNoButton Then
                ' With no buttons, the caption bar height takes the place of the button area.
                Height = lblMessage.Height + m_sizeChange.ToSize.Height + 10 + Windows.Forms.SystemInformation.CaptionHeight
            Else
                Height = lblMessage.Height + m_sizeChange.ToSize.Height + intButtonsHeight + 10
            End If
            ' Centres the form using the primary screen's working-area dimensions.
            Top = (Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - Height) / 2
            Left = (Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - Width) / 2

            ' Must run after Width is set, because centring the buttons depends on the final form
            ' width.
            RePositionButtons()
            blnPainted = True
        End If
    End Sub
End Class
