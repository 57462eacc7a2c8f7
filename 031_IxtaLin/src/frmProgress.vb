' Shows a progress form whose continuous bar, once PerformOwnProgress is set True, advances one
' step per 200 ms timer tick and wraps from 100 back to 0. Each tick can also invoke the delegate
' given in CallbackProc, paced by a millisecond countdown. PerformOwnProgress must be set True
' before CallbackIntervalMiliSecond, and EnableCallBack decides whether the countdown triggers the
' call.
Imports System.Timers

Friend Class frmProgress

    Public Delegate Sub DelTimerCallBack()

    Private WithEvents tmrProgressUpdate As Timers.Timer
    Private m_intCallbackIntervalMiliSecond As Integer
    Private m_intCallbackCounter As Integer
    Private m_delCallbackMethod As DelTimerCallBack
    Private m_boolEnableTimerCallBack As Boolean
    Private m_boolProgressRunning As Boolean

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        lbl_prog_label.Text = "Processing debit/credit purchase. Please use PinPad"
        cmd_cancel.Text = "Cance&l"

    End Sub

#Region " Timer Update Progress Bar "

    Friend WriteOnly Property PerformOwnProgress() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                ProgressBar1.Style = ProgressBarStyle.Continuous
                ProgressBar1.Maximum = 100
                ProgressBar1.Step = 1
                ' Elapsed is raised on the form's thread through SynchronizingObject once the
                ' handle exists; this turns off the check for any tick raised before that.
                CheckForIllegalCrossThreadCalls = False
                tmrProgressUpdate = New Timers.Timer(200)
                tmrProgressUpdate.SynchronizingObject = Me
                ' Read by the Elapsed handler; clearing it keeps the current tick from restarting
                ' the timer.
                m_boolProgressRunning = True
                tmrProgressUpdate.Start()
            Else
                m_boolProgressRunning = False
                tmrProgressUpdate.Stop()
            End If

        End Set
    End Property

    Private Sub tmrProgressUpdate_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrProgressUpdate.Elapsed
        ' Stopped for the tick's duration so a slow callback cannot overlap the next tick;
        ' restarted at the end.
        tmrProgressUpdate.Stop()
        ' At 100 the bar resets to 0 before incrementing, so one sweep takes 100 ticks, about 20
        ' seconds.
        If (ProgressBar1.Value = ProgressBar1.Maximum) Then 'Reset?
            ProgressBar1.Value = 0 'Reset
        End If
        ProgressBar1.Increment(1)
        ProgressBar1.Update()
        If Not IsNothing(m_delCallbackMethod) Then
            ' With an interval of 1000 the counter goes 1000, 800, 600, 400, 200, 0, so the first
            ' call comes on the sixth tick and later ones every fifth. While disabled the counter
            ' keeps falling, so the call fires on the first tick after enabling.
            If m_intCallbackCounter <= 0 AndAlso m_boolEnableTimerCallBack Then
                m_intCallbackCounter = m_intCallbackIntervalMiliSecond
                m_delCallbackMethod.Invoke()
            End If
            m_intCallbackCounter -= CInt(tmrProgressUpdate.Interval)
        End If
        Try
            If Not Me.IsDisposed AndAlso m_boolProgressRunning Then
                tmrProgressUpdate.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Friend WriteOnly Property EnableCallBack() As Boolean
        Set(ByVal Value As Boolean)
            m_boolEnableTimerCallBack = Value
        End Set
    End Property

    Friend WriteOnly Property CallbackIntervalMiliSecond() As Integer
        Set(ByVal Value As Integer)
            ' Zero or negative values are ignored, keeping the earlier interval.
            If Value > 0 Then
                If IsNothing(tmrProgressUpdate) Then
                    Throw New ArgumentException("Invalid property value if PerformOwnProgress is not set")
                End If
                ' Held in milliseconds; each tick subtracts the timer interval.
                m_intCallbackIntervalMiliSecond = Value
                m_intCallbackCounter = m_intCallbackIntervalMiliSecond
            End If
        End Set
    End Property

    Friend WriteOnly Property CallbackProc() As DelTimerCallBack
        Set(ByVal Value As DelTimerCallBack)
            m_delCallbackMethod = Value
        End Set
    End Property

#End Region

#Region " garbage "

    Private Sub frmProgress_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If txt_misc_input.Visible Then txt_misc_input.Focus()
    End Sub

#End Region

End Class
