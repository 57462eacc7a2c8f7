Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Drawing.Printing
Imports IxtaLin.ca.renvolia

Public Module RuntimeConfigurationController

#Region " Properties "
    Private _isCommandLineMode As Boolean = False
    Private _allowFormClose As Boolean = False
    Private _currentRuntimeConfiguration As New ProcessorRuntimeConfiguration()
    Private _gettingRuntimeConfig As Boolean = False
    Private _renvoliaIpAddress As String = "127.0.0.1"
    Private _renvoliaPort As Integer = 32000
    Private _isServerInstall As Boolean = True
    Private _suspendEvents As Boolean = False

    Public ReadOnly Property AppPath() As String
        Get
            Return IO.Path.GetDirectoryName([System].Reflection.Assembly.GetExecutingAssembly.Location)
        End Get
    End Property

#End Region

#Region " Payment Processor Connection "

    ''' <summary>
    ''' Send a Processor Configuration Update request to the Renvolia Payment Service, expecting
    ''' a boolean response for success/failure
    ''' </summary>
    ''' <returns>Boolean value judged by the success/failure of the request.</returns>
    ''' <remarks></remarks>
    Public Function SendRequestToRenvoliaService(ByVal update As ProcessorRuntimeConfigurationUpdate) As Object
        Return SendRequestToRenvoliaService(update, False)
    End Function

    ''' <summary>
    ''' Send a Processor Configuration Update request to the Renvolia Payment Service, expecting
    ''' and returning the response from the server, if any.
    ''' </summary>
    ''' <returns>Response object from the Renvolia Service</returns>
    ''' <remarks></remarks>
    Public Function SendRequestToRenvoliaService(ByVal update As ProcessorRuntimeConfigurationUpdate, ByVal getResponse As Boolean) As Object
        ' If the send throws, the result is False. Otherwise it is whatever the service returned.
        Dim result As Object = True
        Try
            result = CommunicationController.SendConfigurationUpdate(update, getResponse)

            ' retrieve new runtime configurations if we are not already in the process of retrieving them
            If Not _gettingRuntimeConfig AndAlso Not update.hasGetConfiguration Then
                _gettingRuntimeConfig = True
                GetCurrentRuntimeStatus()
                _gettingRuntimeConfig = False
            End If

        Catch ex As SocketException
            result = False
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Retrieve the current run time configuration of the processor.
    ''' 
    ''' Note:  this will update the local value of the current Runtime Configuration
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub GetCurrentRuntimeStatus()
        Try
            Dim config As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
            config.SetGetConfiguration(True)

            Dim result As Object = SendRequestToRenvoliaService(config, True)

            ' Only an exact ProcessorRuntimeConfiguration is accepted. A False, a string or any
            ' other reply keeps the previous cached configuration.
            If result IsNot Nothing AndAlso result.GetType() Is GetType(ProcessorRuntimeConfiguration) Then
                ' UpdateCardEntryOptions returns immediately while this flag is set, so it does
                ' nothing while the cached configuration is being replaced.
                _suspendEvents = True
                _currentRuntimeConfiguration = CType(result, ProcessorRuntimeConfiguration)
                _suspendEvents = False
            End If
        Catch ex As Exception
            ' connection messed up
        End Try
    End Sub

#End Region

#Region " Print Method "

    ''' <summary>
    ''' Print the given string.  Line termination characters should be embedded into the string where appropriate
    ''' so the printed page will have appropriate line carriages.  Words should not wrap in the middle.
    ''' </summary>
    ''' <param name="text">formatted string for printing</param>
    ''' <remarks></remarks>
    Friend Sub Print(ByVal text As String)
        If Not String.IsNullOrEmpty(text) Then
            ' The separator is the two-character sequence ASCII 30 then 29 (record separator,
            ' group separator). Text without it prints as a single line.
            Dim seperators As Byte() = {30, 29}
            Dim lines As String() = text.Split(New String() {System.Text.Encoding.ASCII.GetString(seperators)}, StringSplitOptions.None)

            Dim pdoc As PrintDocument = New PrintDocument()
            AddHandler pdoc.PrintPage, Sub(sender1 As Object, e1 As System.Drawing.Printing.PrintPageEventArgs)
                                           ' draw each line of the text onto the page
                                           Dim yPos As Single = 0

                                           ' One fixed line step is measured from an Arial 9
                                           ' sample with tall and descending letters. Every line
                                           ' advances by this height.
                                           Dim textSize As SizeF
                                           Using measureFont As New Font("Arial", 9)
                                               textSize = e1.Graphics.MeasureString("jEst", measureFont)
                                           End Using

                                           ' bulk of the magic happens here
                                           For Each DocLine As String In lines
                                               ' skip lines that are empty after splitting
                                               If Not String.IsNullOrEmpty(DocLine) Then
                                                   ' HasMorePages is never set, so all lines go on a
                                                   ' single page.
                                                   Using lineFont As New Font("Consolas", 9), lineBrush As New SolidBrush(Color.Black)
                                                       e1.Graphics.DrawString(DocLine, lineFont, lineBrush, New RectangleF(0, yPos, pdoc.DefaultPageSettings.PrintableArea.Width, pdoc.DefaultPageSettings.PrintableArea.Height))
                                                   End Using
                                                   yPos += textSize.Height
                                               End If
                                           Next
                                       End Sub
            ' This prints to the default printer.
            Try
                pdoc.Print()
            Finally
                pdoc.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Prints the last credit card interaction transaction receipt for this registerId
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ReprintLastTransaction(ByVal registerId As String)
        Dim config As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        config.SetGetLastReceiptForRegisterId(registerId)

        Dim result As Object = SendRequestToRenvoliaService(config, True)
        If result.GetType() Is GetType(String) Then
            ' The "Error" prefix is matched without regard to case. A non-string reply prints
            ' nothing.
            If CType(result, String).StartsWith("Error", StringComparison.InvariantCultureIgnoreCase) Then
                MsgBox(CType(result, String))
            Else
                Dim seperators As Byte() = {30, 29}
                Dim lines As String() = CType(result, String).Split(New String() {System.Text.Encoding.ASCII.GetString(seperators)}, StringSplitOptions.None)
                Dim index As Integer = 0
                While index < lines.Length
                    ' Each segment loses its first six characters, so "123456Total" prints as
                    ' "Total". A segment of six characters or fewer becomes empty.
                    lines(index) = If(lines(index).Length > 6, lines(index).Substring(6), String.Empty)
                    index += 1
                End While
                ' Rejoin with the same two-character separator so Print splits the text into the
                ' same lines again.
                Print(String.Join(System.Text.Encoding.ASCII.GetString(seperators), lines))
            End If
        End If
    End Sub

    ''' <summary>
    ''' allows the ability to update the terminal to accept a tip amount for the next transaction, which should be a credit card purchase
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SetTipAmountForNextTransaction(ByVal tipAmount As String)
        If String.IsNullOrEmpty(tipAmount) Then
            MsgBox(My.Resources.__StandardMessages.RCC_0130)
            Return
        End If

        Dim dblTipAmount As Double = 0.0R

        Try
            ' Double.Parse follows the current culture. Any format or overflow failure is reported
            ' and the method stops.
            dblTipAmount = Double.Parse(tipAmount)
        Catch ex As Exception
            MsgBox(String.Format("Tip Amount {0} is not valid.  Please enter a valid tip amount", tipAmount))
            Return
        End Try

        ' N2 shows two decimals only, so 3.456 is confirmed as "3.46", while the full 3.456 is
        ' sent.
        Dim result As MsgBoxResult = MsgBox(String.Format(My.Resources.__StandardMessages.RCC_0131, dblTipAmount.ToString("N2")), MsgBoxStyle.YesNo, My.Resources.__StandardMessages.RCC_0100_T)
        If MsgBoxResult.No = result Then
            Return
        End If

        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        request.SetTipAmount(dblTipAmount)
        request.LocationId = Global.IxtaLin.GlobalProperties.Location
        request.RegisterId = Global.IxtaLin.GlobalProperties.Register

        Dim response As Object = SendRequestToRenvoliaService(request)
        ' Success is shown only for a Boolean True reply. Any other reply ends silently.
        If response.GetType() Is GetType(System.Boolean) AndAlso CBool(response) Then
            MsgBox(String.Format(My.Resources.__StandardMessages.RCC_0132, dblTipAmount.ToString("N2")))
        End If
    End Sub

    ''' <summary>
    ''' when issuing a refund, the merchant needs to be able to enter the authorization code
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SetRefundAuthorizationCode(ByVal authCode As String)
        If String.IsNullOrEmpty(authCode) Then
            MessageBox.Show(My.Resources.__StandardMessages.RCC_0120)
            Return
        End If

        Dim result As DialogResult = MessageBox.Show(String.Format(My.Resources.__StandardMessages.RCC_0121, authCode), My.Resources.__StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If DialogResult.No = result Then
            Return
        End If

        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        request.SetRefundAuthorizationCode(authCode)
        request.LocationId = GlobalProperties.Location
        request.RegisterId = GlobalProperties.Register

        Dim response As Object = SendRequestToRenvoliaService(request)
        If response.GetType() Is GetType(Boolean) AndAlso CBool(response) Then
            MsgBox(String.Format(My.Resources.__StandardMessages.RCC_0122, authCode))
        End If
    End Sub

    ''' <summary>
    ''' update the runtime configuration to enable manual card entry mode for the next transaction
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdateCardEntryOptions()
        If _suspendEvents Then
            Return
        End If

        Dim Message As String = "Switch to MANUAL Card Entry for the next transaction?"

        Dim result As MsgBoxResult = MsgBox(Message, MsgBoxStyle.YesNo, "Confirm")
        If MsgBoxResult.No = result Then
            Return
        End If

        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        request.SetUseManualCardEntryMode(True)
        SendRequestToRenvoliaService(request)

        ' The reply is not checked, so this confirmation shows after the fixed pause whatever the
        ' service answered.
        Threading.Thread.Sleep(500)
        MsgBox("Next transaction will be completed with Manual Card Entry")
    End Sub

    ''' <summary>
    ''' updates the payment processor to ONLINE or OFFLINE.  This affects how the next transaction will be 
    ''' completed.  If processing offline, an offline authorization must be done.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdateOnlineStatus(ByVal isOnline As Boolean, ByVal authorizationNumber As String)
        Dim currentOnline As Boolean = Not _currentRuntimeConfiguration.UseOfflineMode

        ' The requirement is checked against the cached state, not against isOnline.
        If currentOnline AndAlso String.IsNullOrEmpty(authorizationNumber) Then
            MsgBox("Offline Authorization Number is required to go OFFLINE")
            Return
        End If

        Dim Message As String = If(currentOnline, "Set Payment Processing to OFFLINE?", "Set Payment Processing to ONLINE?")

        Dim result As MsgBoxResult = MsgBox(Message, MsgBoxStyle.YesNo, "Confirm")
        If MsgBoxResult.No = result Then
            Return
        End If

        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        ' A call made while online sends OFFLINE with the number, matching the confirmed mode.
        ' A call made while offline sends ONLINE and clears the number, so it always goes back
        ' online.
        If Not currentOnline Then
            request.SetUseOfflineMode(False)
            request.SetOfflineAuthorizationNumber(String.Empty)
        Else
            request.SetUseOfflineMode(True)
            request.SetOfflineAuthorizationNumber(authorizationNumber)
        End If

        SendRequestToRenvoliaService(request)

        Threading.Thread.Sleep(500)
        ' Re-read the configuration so the message reports the mode the service actually holds,
        ' not the one requested.
        GetCurrentRuntimeStatus()
        MsgBox(String.Format("Payment Processing is currently working in {0} mode", IIf(_currentRuntimeConfiguration.UseOfflineMode, "OFFLINE", "ONLINE")))

    End Sub
#End Region

#Region " Terminal Commands "

    ''' <summary>
    ''' Send the CLOSE BATCH command for a given register ID
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function TerminalCloseBatch(ByVal terminalId As String) As String
        Return TerminalCloseBatch(terminalId, False)
    End Function

    Friend Function TerminalCloseBatch(ByVal terminalId As String, ByVal closeAll As Boolean) As String
        Dim getTerminalIdRequest As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        getTerminalIdRequest.SetGetTerminalIds(True)

        Dim terminalIdsResponse As Object = SendRequestToRenvoliaService(getTerminalIdRequest, True)
        Dim result As String
        Dim terminalIdList As String = String.Empty

        ' No reply or an empty string reply means the service knows no terminals.
        If terminalIdsResponse Is Nothing OrElse (terminalIdsResponse.GetType() Is GetType(String) AndAlso String.IsNullOrEmpty(CStr(terminalIdsResponse))) Then
            Return "No Terminals Found"
        End If

        ' A Server configuration needs a terminal ID, either from the argument or from
        ' GlobalProperties.Terminal.
        If (GlobalProperties.ConfigurationType = GlobalProperties.ConfigurationTypes.Server) _
          AndAlso terminalId.IsNullOrWhiteSpace AndAlso GlobalProperties.Terminal.IsNullOrWhiteSpace Then
            Return "Terminal ID must be supplied in Server configuration"
        End If

        ' closeAll takes every listed terminal, and a terminal ID passed is the one closed.
        ' Otherwise IndexOf > 0 means there is a comma after the first character: "T1,T2" opens
        ' the selection form, while "T1" is used directly.
        If closeAll Then
            terminalIdList = CStr(terminalIdsResponse)
        ElseIf Not terminalId.IsNullOrWhiteSpace Then
            terminalIdList = terminalId
        ElseIf (terminalIdsResponse IsNot Nothing) AndAlso (terminalIdsResponse.GetType() Is GetType(String)) AndAlso Not CStr(terminalIdsResponse).IsNullOrWhiteSpace AndAlso CStr(terminalIdsResponse).IndexOf(",") > 0 Then
            terminalIdList = frmTerminalSelection.SelectTerminals(Nothing, CStr(terminalIdsResponse))
        Else
            terminalIdList = CStr(terminalIdsResponse)
        End If


        ' Empty entries are dropped, so "T1,,T2" yields T1 and T2. Every ID gets a command, and
        ' the outcome of each is added to result, one paragraph per terminal. If there are no
        ' IDs, result stays Nothing and that is returned.
        Dim addResult As Action(Of String) = Sub(text) result = If(result Is Nothing, text, result & Environment.NewLine & Environment.NewLine & text)
        For Each item As String In terminalIdList.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim transactionXml As String = "<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>51</ACTION_TYPE><TERMINAL_NO>" & item & "</TERMINAL_NO></TRANS>"

            Dim closeBatch As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
            closeBatch.SetCustomTransactionCommand(transactionXml)

            Dim response As Object = SendRequestToRenvoliaService(closeBatch, True)
            If response.GetType() Is GetType(String) Then
                Try
                    If CStr(response).StartsWith("ERROR:") Then
                        ' Substring(6) drops the six characters of "ERROR:".
                        addResult(String.Format("An error occured sending Batch Close for Terminal {0}" & Environment.NewLine & Environment.NewLine & "{1}", item, CStr(response).Substring(6)))
                        Continue For
                    ElseIf CStr(response).Contains("<CustomerReceipt>") AndAlso CStr(response).Contains("</CustomerReceipt>") Then
                        Dim receiptText As String = CStr(response)
                        ' 17 is the length of "<CustomerReceipt>". The receipt is the text up to
                        ' the first closing tag after it.
                        receiptText = receiptText.Substring(receiptText.IndexOf("<CustomerReceipt>") + 17)
                        receiptText = receiptText.Substring(0, receiptText.IndexOf("</CustomerReceipt>"))
                        If Not String.IsNullOrEmpty(receiptText) Then
                            Print(receiptText)
                        End If
                    End If
                Catch ex As Exception
                    addResult(String.Format("An error was encountered preparing to print for Terminal {0}", item))
                    Continue For
                End Try

                ' Any string reply without "ERROR:" counts as completed, whether or not it
                ' contained a receipt.
                addResult(String.Format("Batch Close for Terminal {0} Completed", item))
                Continue For
            End If

            ' This point is reached only when the reply is not a String.
            addResult(String.Format("Batch Close Failed for Terminal {0}", item))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Send the GetBatchTotals command for a given register ID
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub TerminalGetBatchTotals(ByVal terminalIds As String)
        Dim getTerminalIdRequest As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        getTerminalIdRequest.SetGetTerminalIds(True)

        Dim result As String = String.Empty

        If String.IsNullOrEmpty(terminalIds) Then
            MsgBox("No Terminals found")
            Return
        End If

        ' As in closing a batch, every terminal is processed; here each one gets its own message.
        For Each item As String In terminalIds.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim transactionXml As String = "<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>55</ACTION_TYPE><TERMINAL_NO>" & item & "</TERMINAL_NO></TRANS>"

            Dim closeBatch As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
            closeBatch.SetCustomTransactionCommand(transactionXml)

            Dim response As Object = SendRequestToRenvoliaService(closeBatch, True)
            ' VB compares Nothing as the default of the other operand's type, so an empty string
            ' or a False reply also lands in the failure branch.
            If Not response = Nothing AndAlso response.GetType() Is GetType(String) Then
                Try
                    If CStr(response).StartsWith("ERROR:") Then
                        MessageBox.Show(String.Format("An error occured retrieving Batch Totals for Terminal {0}" & Environment.NewLine & Environment.NewLine & "{1}", item, CStr(response).Substring(6)))
                        Continue For
                    ElseIf CStr(response).Contains("<CustomerReceipt>") AndAlso CStr(response).Contains("</CustomerReceipt>") Then
                        Dim receiptText As String = CStr(response)
                        receiptText = receiptText.Substring(receiptText.IndexOf("<CustomerReceipt>") + 17)
                        receiptText = receiptText.Substring(0, receiptText.IndexOf("</CustomerReceipt>"))
                        If Not String.IsNullOrEmpty(receiptText) Then
                            Print(receiptText)
                        End If
                    End If
                Catch ex As Exception
                    MsgBox(String.Format("An error was encountered preparing to print Batch Totals for Terminal {0}", item))
                    Continue For
                End Try

                MessageBox.Show(String.Format("Retrieve Batch Totals for Terminal {0} Completed", item))
            Else
                MessageBox.Show(String.Format("Retrieve Batch Totals Failed for Terminal {0}", item))
            End If
        Next
    End Sub

#End Region

End Module

Public Class TerminalServices
    ''' <summary>
    ''' Send the CLOSE BATCH command for a given register ID
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CloseBatch() As String
        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        request.SetCloseBatchForRegisterId(GlobalProperties.Register)

        Dim response As Object = CommunicationController.SendConfigurationUpdate(request, True)
        If response.GetType() Is GetType(String) Then
            Try
                If CStr(response).StartsWith("ERROR:") Then
                    Return String.Format("An error occured sending Batch Close" & Environment.NewLine & Environment.NewLine & "{0}", CStr(response).Substring(6))
                ElseIf CStr(response).Contains("RECEIPT:") Then
                    Dim receiptText As String = CStr(response)
                    receiptText = receiptText.Substring(8) ' remove the "RECEIPT:" prefix
                    If Not String.IsNullOrEmpty(receiptText) Then
                        RuntimeConfigurationController.Print(receiptText)
                    End If
                End If
            Catch ex As Exception
                Return "An error was encountered preparing to print Batch Close results"
            End Try

            Return "Batch Close Completed"
        End If

        Return "Batch Close Failed"
    End Function

    Public Shared Function GetLastTerminalTransaction() As String
        Return GetLastTerminalTransactionForLocationRegister(String.Empty, String.Empty)
    End Function

    Public Shared Function GetLastTerminalTransactionForLocationRegister(ByVal locationId As String, ByVal registerId As String) As String
        Dim request As ProcessorRuntimeConfigurationUpdate = New ProcessorRuntimeConfigurationUpdate()
        request.SetGetLastTerminalTransactionForLocationRegister(locationId, registerId)

        ' The Object reply is converted to String implicitly, so a Boolean True comes back as
        ' "True".
        Return CommunicationController.SendConfigurationUpdate(request, True)
    End Function
End Class

''' <summary>
''' Represents a transaction's payment detail, which can be written to and read from XML
''' </summary>
''' <remarks></remarks>
Public Class TransactionDetail
    Public Amount As Integer = 0
    Public AuthCode As String = String.Empty
    Public CardNumber As String = String.Empty
    Public CardType As String = String.Empty
    Public Location As String = String.Empty
    Public Register As String = String.Empty
    Public Result As String = String.Empty
    Public TransDate As String = String.Empty
    Public TransTime As String = String.Empty
    Public TransType As String = String.Empty
    Public Property XmlData() As String
        Get
            Return GetXmlData()
        End Get
        Set(ByVal value As String)
            LoadXmlData(value)
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal xmlData As String)
        ' Invalid XML leaves a default-valued object and raises no error.
        Me.XmlData = xmlData
    End Sub

    ''' <summary>
    ''' Every field is always written, empty ones as empty elements, in this fixed order. InnerText
    ''' escapes markup characters.
    ''' </summary>
    Private Function GetXmlData() As String
        Dim xDoc As New Xml.XmlDocument
        xDoc.AppendChild(xDoc.CreateElement("TransactionDetail"))
        Dim root As Xml.XmlElement = xDoc("TransactionDetail")

        root.AppendChild(xDoc.CreateElement("Amount"))
        ' The Integer is converted implicitly, so 1250 is written as "1250".
        root("Amount").InnerText = Me.Amount

        root.AppendChild(xDoc.CreateElement("AuthCode"))
        root("AuthCode").InnerText = Me.AuthCode

        root.AppendChild(xDoc.CreateElement("CardNumber"))
        root("CardNumber").InnerText = Me.CardNumber

        root.AppendChild(xDoc.CreateElement("CardType"))
        root("CardType").InnerText = Me.CardType

        root.AppendChild(xDoc.CreateElement("Location"))
        root("Location").InnerText = Me.Location

        root.AppendChild(xDoc.CreateElement("Register"))
        root("Register").InnerText = Me.Register

        root.AppendChild(xDoc.CreateElement("Result"))
        root("Result").InnerText = Me.Result

        root.AppendChild(xDoc.CreateElement("TransDate"))
        root("TransDate").InnerText = Me.TransDate

        root.AppendChild(xDoc.CreateElement("TransTime"))
        root("TransTime").InnerText = Me.TransTime

        root.AppendChild(xDoc.CreateElement("TransType"))
        root("TransType").InnerText = Me.TransType

        ' InnerXml carries no XML declaration.
        Return xDoc.InnerXml
    End Function

    Private Sub LoadXmlData(ByVal xmlData As String)
        Try
            Dim trx As Xml.XmlNode
            ' With no resolver, external resources referenced by the input are not loaded.
            trx = New Xml.XmlDocument With {.XmlResolver = Nothing, .InnerXml = xmlData}
            ' If the root is not TransactionDetail, trx becomes Nothing and the next access
            ' throws. That exception is caught below, and every field keeps its prior value.
            trx = trx("TransactionDetail")

            If Not IsNothing(trx("Amount")) Then
                ' CInt rounds half to even, so "12.5" becomes 12. Non-numeric or out-of-range text
                ' throws before any later field is read.
                Me.Amount = CInt(trx("Amount").InnerText)
            End If

            If Not IsNothing(trx("AuthCode")) Then
                Me.AuthCode = trx("AuthCode").InnerText
            End If

            If Not IsNothing(trx("CardNumber")) Then
                Me.CardNumber = trx("CardNumber").InnerText
            End If

            If Not IsNothing(trx("CardType")) Then
                Me.CardType = trx("CardType").InnerText
            End If

            If Not IsNothing(trx("Location")) Then
                Me.Location = trx("Location").InnerText
            End If

            If Not IsNothing(trx("Register")) Then
                Me.Register = trx("Register").InnerText
            End If

            If Not IsNothing(trx("Result")) Then
                Me.Result = trx("Result").InnerText
            End If

            If Not IsNothing(trx("TransDate")) Then
                Me.TransDate = trx("TransDate").InnerText
            End If

            If Not IsNothing(trx("TransTime")) Then
                Me.TransTime = trx("TransTime").InnerText
            End If

            If Not IsNothing(trx("TransType")) Then
                Me.TransType = trx("TransType").InnerText
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub
End Class
