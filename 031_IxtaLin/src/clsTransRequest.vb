''' <summary>
''' One request to the service, written as the tags of a TRANS message. ISQUEUED is sent only for
''' queued requests; the service then holds the request for the next purchase on that register.
''' </summary>
Friend Class clsTransRequest
    Public Property RequestType As String = String.Empty
    Public Property ActionType As String = String.Empty
    Public Property Amount As String = String.Empty
    Public Property CardNumber As String = String.Empty
    Public Property IsQueued As Boolean
    Public Property Location As String = String.Empty
    Public Property Provider As String = String.Empty
    Public Property Register As String = String.Empty
    Public Property TransactionNumber As String = String.Empty

    Public ReadOnly Property Xml() As String
        Get
            Return clsIxtaLin.MSG_START_INDICATOR &
                "<REQUEST_TYPE>" & RequestType & "</REQUEST_TYPE><ACTION_TYPE>" & ActionType & "</ACTION_TYPE>" &
                "<REQ_TRANS_ID>" & TransactionNumber & "</REQ_TRANS_ID><AMOUNT>" & Amount & "</AMOUNT>" &
                "<PROVIDER>" & Provider & "</PROVIDER><CARD_NO>" & CardNumber & "</CARD_NO>" &
                IIf(IsQueued, "<ISQUEUED>True</ISQUEUED>", String.Empty) &
                "<LOCATION>" & Location & "</LOCATION><REGISTER>" & Register & "</REGISTER>" &
                clsIxtaLin.MSG_END_INDICATOR
        End Get
    End Property
End Class
