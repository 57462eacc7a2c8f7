' Wraps two terminal requests: fetching the last transaction and voiding the last terminal
' transaction. Each call fills a fresh ProcessorRuntimeConfigurationUpdate and sends it through
' CommunicationController.SendConfigurationUpdate with True as the second argument. The void call
' turns the loosely typed reply into a Boolean.
Imports IxtaLin.ca.renvolia

Public Class TransactionServices

    Public Shared Function GetLastRenvoliaTransaction() As String
        ' Delegates with empty location and register ids instead of keeping a separate request
        ' path.
        Return GetLastRenvoliaTransactionForLocationRegister(String.Empty, String.Empty)
    End Function

    Public Shared Function GetLastRenvoliaTransactionForLocationRegister(locationId As String, registerId As String) As String
        Dim runtimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        runtimeConfigurationUpdate.SetGetLastRenvoliaTransactionForLocationRegister(locationId, registerId)
        Return CommunicationController.SendConfigurationUpdate(runtimeConfigurationUpdate, True)
    End Function

    Public Shared Function VoidLastTerminalTransaction(locationId As String, registerId As String, authCode As String) As Boolean
        Dim runtimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        runtimeConfigurationUpdate.SetVoidLastTerminalTransaction(locationId, registerId, authCode)
        Dim result = CommunicationController.SendConfigurationUpdate(runtimeConfigurationUpdate, True)

        ' The reply is read by its runtime type. A Boolean is returned as is, and "True" or
        ' "False" in any case is converted. Any other string is shown to the user and gives False,
        ' and anything else also gives False.
        If TypeOf result Is Boolean Then
            Return CBool(result)
        ElseIf (TypeOf result Is String) AndAlso (CStr(result).Equals("False", StringComparison.InvariantCultureIgnoreCase) OrElse
                                                  CStr(result).Equals("True", StringComparison.InvariantCultureIgnoreCase)) Then
            Return Convert.ToBoolean(result)
        ElseIf TypeOf result Is String Then
            MsgBox(CStr(result))
            Return False
        Else
            Return False
        End If
    End Function

End Class
