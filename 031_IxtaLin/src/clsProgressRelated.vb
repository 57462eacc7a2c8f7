''' <summary>
''' Shows frmProgress while a request is with the service: the bar runs on its own timer until
''' StopAutoProgress or Dispose.
''' </summary>
Friend Class clsProgressRelated
    Implements IDisposable

    ''' <summary>
    ''' The progress form is created at construction but is not shown until StartAutoProgress, so
    ''' the labels can be set beforehand.
    ''' </summary>
    Private m_fProgress As frmProgress
    Private m_fOwner As Form

    Public Sub New(ByVal owner As Form, ByVal showCancel As Boolean)
        m_fOwner = owner
        m_fProgress = New frmProgress
        ' Whether the cancel button shows is fixed here, once for the life of this object.
        m_fProgress.cmd_cancel.Visible = showCancel
    End Sub

    Public Property ProgressLabel() As String
        Get
            Return m_fProgress.lbl_prog_label.Text
        End Get
        Set(ByVal value As String)
            m_fProgress.lbl_prog_label.Text = value
            ' DoEvents lets the new text paint while the calling thread stays busy with its
            ' request.
            Application.DoEvents()
        End Set
    End Property

    Public Property ProgressLabel2() As String
        Get
            Return m_fProgress.lbl_prog_label2.Text
        End Get
        Set(ByVal value As String)
            m_fProgress.lbl_prog_label2.Text = value
            ' An empty or null second line hides its label, so clearing the text also removes the
            ' line.
            m_fProgress.lbl_prog_label2.Visible = Not String.IsNullOrEmpty(value)
            Application.DoEvents()
        End Set
    End Property

    Public Sub StartAutoProgress()
        m_fProgress.PerformOwnProgress = True
        m_fProgress.Show(m_fOwner)
        Application.DoEvents()
    End Sub

    Public Sub StopAutoProgress()
        If m_fProgress.Visible Then
            ' The form's own progress is switched off before hiding, so the bar stops advancing
            ' while hidden.
            m_fProgress.PerformOwnProgress = False
            m_fProgress.Hide()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_fProgress Is Nothing Then Exit Sub
        StopAutoProgress()
        m_fProgress.Close()
        m_fProgress.Dispose()
        ' Clearing the field makes a second Dispose return at the first check.
        m_fProgress = Nothing
    End Sub
End Class
