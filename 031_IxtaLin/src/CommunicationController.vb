' Sends a configuration request to a local service over TCP and, if asked, reads the reply back as
' a configuration object or a string, depending on which request flag is set. The one-argument
' overload only sends. The address and port are shared fields, read each time a client is created,
' so changing them affects every later call. Socket errors and timeouts inside the Try become a
' message string; otherwise the result is True.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports IxtaLin.ca.renvolia

Public Class CommunicationController

    Public Shared IpAddress As String = "127.0.0.1"
    Public Shared IpPort As Int32 = 32000

    Public Shared Function SendConfigurationUpdate(ByVal configUpdate As ProcessorRuntimeConfigurationUpdate) As Object
        ' Sends without reading a reply, so the result is True unless a socket error or timeout is
        ' caught.
        Return SendConfigurationUpdate(configUpdate, False)

    End Function

    Public Shared Function SendConfigurationUpdate(ByVal configUpdate As ProcessorRuntimeConfigurationUpdate, ByVal getResponse As Boolean) As Object

        ' The connection opens here, before the Try, so any exception while connecting goes
        ' straight to the caller.
        Dim client As New TcpClient(IpAddress, IpPort)

        ' Timeouts are in milliseconds: one second to send and two minutes to wait for a reply.
        client.SendTimeout() = 1000
        client.ReceiveTimeout() = 120000

        Try
            ' A custom command is sent in place of the Xml, never together with it.
            If configUpdate.HasCustomTransactionCommand Then
                client.Client.Send(Encoding.UTF8.GetBytes(configUpdate.CustomTransactionCommand))
            Else
                client.Client.Send(Encoding.UTF8.GetBytes(configUpdate.Xml))
            End If

            If getResponse Then
                Dim ms As New MemoryStream()
                Dim bytes(1024 * 32 - 1) As Byte
                Dim count As Integer = 0

                ' Receive is repeated while more of the reply has arrived, each read taking at most
                ' 32768 bytes. The service keeps the connection open after its reply.
                Do
                    count = client.Client.Receive(bytes)
                    ms.Write(bytes, 0, count)
                Loop While count > 0 AndAlso client.Client.Available > 0

                ' The trimmed text is used by every branch except the last-receipt one, which
                ' decodes the raw bytes again.
                Dim result As String = Encoding.UTF8.GetString(ms.ToArray()).Trim()

                ' The flags are checked in this order, and the first one set decides the result
                ' type.
                If configUpdate.HasGetConfiguration Then
                    Dim config As New ProcessorRuntimeConfiguration With {.Xml = result}
                    Return config

                ElseIf configUpdate.HasGetLastReceipt Then
                    Return System.Text.UTF8Encoding.UTF8.GetString(ms.ToArray())
                ElseIf configUpdate.HasCustomTransactionCommand Then
                    Try
                        Return result
                    Catch ex As Exception
                        Exit Try
                    End Try

                ElseIf configUpdate.HasGetTerminalIds Then
                    Return result
                ElseIf configUpdate.HasGetLastRenvoliaTransaction Then
                    Return result
                ElseIf configUpdate.HasGetLastTerminalTransaction Then
                    Return result
                ElseIf configUpdate.HasVoidLastTerminalTransaction Then
                    Return result
                ElseIf configUpdate.HasCloseBatchForRegisterId Then
                    Return result

                End If

            End If

        Catch ex As SocketException
            Return "Connection issue or timeout processing request"
        Catch ex As TimeoutException
            Return "Connection issue or timeout processing request"
        Finally
            ' Runs on every return and on every caught exception.
            client.Close()
            client = Nothing
        End Try
        ' Reached when no reply was requested or when none of the checked flags is set.
        Return True

    End Function

End Class
