Imports System.IO
Imports System.Data
Imports Microsoft.Win32
Imports System.Text
Imports System.Reflection

''' <summary>
''' All members are Shared. Messages go to daily files named after their kind and date, placed in a
''' folder that is resolved once and cached in m_strLogPath.
''' </summary>
Public Class PayLLogger
   ''' <summary>
   ''' Stays Nothing until the first write. Whichever writer runs first fills it, and every later
   ''' call reuses that folder for the rest of the process.
   ''' </summary>
   Private Shared m_strLogPath As String = Nothing
   ''' <summary>
   ''' Only DebugLog, ErrorLog, CommLog and PATHWAY have distinct values (0 to 3); every other
   ''' member repeats one of them, so WriteLog chooses a file from these four alone.
   ''' </summary>
   Enum LogType
      DebugLog
      ErrorLog
      CommLog
      PATHWAY
      ' Names used by the processors, each mapped onto one of the log files above.
      [ERROR] = ErrorLog
      ELOG = ErrorLog
      APP_ERROR = ErrorLog
      LOG_CRITICAL = ErrorLog
      COMM = CommLog
      FILE = DebugLog
      ToFile = DebugLog
      FILE_CONSOLE = DebugLog
      DETAILEDFILE = DebugLog
      APPEND = DebugLog
      Both = DebugLog
      ALWAYS = DebugLog
      APP_NORM = DebugLog
      ActivityLog = DebugLog
      ProcessLog = DebugLog
      LogFileWithOutErrorCode = DebugLog
      DEBUG = DebugLog
      LOG_DEBUG = DebugLog
      TRACE = DebugLog
      TraceLog = DebugLog
      Verbose = DebugLog
      INFO = DebugLog
      INF = DebugLog
      INFORMATION = DebugLog
      LOG_TYPE_INFO = DebugLog
      WARNING = DebugLog
   End Enum
   ''' <summary>
   ''' Just another name for DebugLog, so anything logged with it lands in the DEBUG file.
   ''' </summary>
   Public Const LOG_LEVEL_DEBUG As LogType = LogType.DebugLog

   ' Message levels for WriteCommMsg: a message is written when the configured level is at least its level.
   Enum CommMsgType
      COMM_TCPIP = 1
   End Enum
   ''' <summary>
   ''' Passed to WriteCommMsg as a level through CInt; with LOW (1), a message is written whenever
   ''' the configured level is 1 or more.
   ''' </summary>
   Enum LogPriority
      LOW = 1
   End Enum
   Enum PayLLogModule
      Log_Device = 1
   End Enum
   ''' <summary>
   ''' Both the configured and the program value are converted with CInt and compared by the level
   ''' rule in WriteCommMsg.
   ''' </summary>
   Enum AppBehaviourEnum
      OperationsAndErrorOnly = 1
   End Enum
   Enum LOGLEVEL
      LOG_PACKET = 1
   End Enum

   ''' <summary>Set from the program's Debug setting; WriteDebugMsg writes to the debug log only while it is True.</summary>
   Public Shared EnableDebugLogging As Boolean = False

   ''' <summary>
   ''' Writes the same header to the comm, debug and error files, in upper case after two blank
   ''' lines, with no timestamp or process name.
   ''' </summary>
   Public Shared Sub WriteLogHeaders(ByVal header As String)
      WriteLog(LogType.CommLog, header, True)
      WriteLog(LogType.DebugLog, header, True) 'log the messages to renvoliadebug
      WriteLog(LogType.ErrorLog, header, True)
   End Sub
   ''' <summary>
   ''' Stamps the entry with the current time, which also decides which day's file it goes into.
   ''' </summary>
   Public Shared Sub WriteLog(ByVal enumLogType As LogType, ByVal strMsg As String)
      WriteLog(enumLogType, strMsg, False)

   End Sub

   ''' <summary>
   ''' logTime sets both the stamp and the file. An entry with logTime at 23:59 on one day goes into
   ''' that day's file even when it is written after midnight.
   ''' </summary>
   Public Shared Sub WriteLog(ByVal enumLogType As LogType, ByVal strMsg As String, ByVal logTime As Date?)
      WriteLog(enumLogType, strMsg, False, logTime)
   End Sub

   Public Shared Sub WriteLog(ByVal enumLogType As LogType, ByVal strMsg As String, ByVal isHeader As Boolean)
      WriteLog(enumLogType, strMsg, isHeader, Nothing)
   End Sub

   ''' <summary>
   ''' Every public overload ends here. It resolves the folder, picks a file by type and date,
   ''' prefixes the process name and appends one line, opening and closing the file for each message
   ''' so no handle stays open between writes.
   ''' </summary>
   Private Shared Sub WriteLog(ByVal enumLogType As LogType, ByVal strMsg As String, ByVal isHeader As Boolean, ByVal logTime As Date?)
      Dim sw As StreamWriter = Nothing
      Dim tmpFileName As String
      Dim useTime As Date = Now
      ' A Nothing logTime keeps the Now captured above.
      If Not IsNothing(logTime) Then
         useTime = CDate(logTime)
      End If

      Try
         ' GetLogPath is an instance method, so a throwaway instance is created only to resolve
         ' the folder once.
         If m_strLogPath Is Nothing Then
            Dim objPayLLogger As New PayLLogger()
            m_strLogPath = objPayLLogger.GetLogPath()
         End If

         ' Anything other than PATHWAY, ErrorLog or CommLog falls to DEBUG, including every alias
         ' of DebugLog.
         Select Case enumLogType
            Case LogType.PATHWAY
               tmpFileName = "PATHWAY"
            Case LogType.ErrorLog
               tmpFileName = "ERROR"
            Case LogType.CommLog
               tmpFileName = "COMM"
            Case Else
               tmpFileName = "DEBUG"
         End Select

         ' Builds names of the form ERROR_yyyy-MM-dd.log, one file per type per day. The ToUpper
         ' call leaves these names as they already are.
         tmpFileName = String.Format("{0}_{1}.log", tmpFileName.ToUpper, useTime.ToString("yyyy-MM-dd"))
         If isHeader = False Then
            ' The process name is padded to 12 characters and followed by a tab. Longer names are
            ' not cut, so the following column shifts for them.
            strMsg = Process.GetCurrentProcess().ProcessName.PadRight(12, " "c) & vbTab & strMsg
         End If
         ' The folder is checked on every write, so deleting it while the program runs only makes
         ' the next write recreate it.
         If Not System.IO.Directory.Exists(m_strLogPath) Then
            System.IO.Directory.CreateDirectory(m_strLogPath)
         End If
         ' True opens the file for appending. If opening fails, for example because the file is
         ' locked, the empty Catch drops the message and the caller sees no error.
         sw = New StreamWriter(Path.Combine(m_strLogPath, tmpFileName), True)
         sw.AutoFlush = True

         ' Header lines carry no timestamp, which makes them stand out when reading the file.
         If isHeader = True Then
            sw.WriteLine(vbCrLf + vbCrLf + strMsg.ToUpper)
         Else
            ' Regular lines read: time to the millisecond, tab, padded process name, tab, message.
            sw.WriteLine(useTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & strMsg)
         End If

      Catch ex As Exception

      Finally
         ' Runs on every path, including after a failed write, so the file is released either way.
         If Not IsNothing(sw) Then
            sw.Close()
            sw.Dispose()
         End If
      End Try

   End Sub
   ''' <summary>
   ''' Logs ToString of the exception, so the type, message, stack trace and inner exceptions all go
   ''' into the file.
   ''' </summary>
   Public Shared Sub WriteLog(ByVal enumLogType As LogType, ByVal exLog As Exception)
      WriteLog(enumLogType, exLog.ToString())
   End Sub

   ''' <summary>
   ''' Messages are silently dropped unless EnableDebugLogging has been switched on.
   ''' </summary>
   Public Shared Sub WriteDebugMsg(ByVal strMsg As String)
      If EnableDebugLogging Then WriteLog(LogType.DebugLog, strMsg)
   End Sub

   ''' <summary>
   ''' Resolving the folder here gives the same result as WriteLog's own lazy check. The message
   ''' always goes to the COMM file.
   ''' </summary>
   Public Shared Sub WriteCommMsg(ByVal strMsg As String)
      If m_strLogPath Is Nothing Then
         Dim objPayLLogger As New PayLLogger()
         m_strLogPath = objPayLLogger.GetLogPath()
      End If

      WriteLog(LogType.CommLog, strMsg)
   End Sub
   Public Shared Sub WriteCommMsg(ByVal strMsg As String, ByVal intLogConfig As Integer, ByVal intLogProgram As Integer)
      Dim blnLog As Boolean = False
      If m_strLogPath Is Nothing Then
         Dim objPayLLogger As New PayLLogger()
         m_strLogPath = objPayLLogger.GetLogPath()
      End If

      ' Example: config 2 and program 1 gives a written message; config 0 and program 1 gives a
      ' dropped one.
      If intLogConfig >= intLogProgram Then blnLog = True

      If blnLog Then
         WriteLog(LogType.CommLog, strMsg)
      End If
   End Sub
   ''' <summary>
   ''' Uses 1 as the program level, so any configured level of 1 or more writes the message.
   ''' </summary>
   Public Shared Sub WriteCommMsg(ByVal strMsg As String, ByVal intLogConfig As Integer)
      WriteCommMsg(strMsg, intLogConfig, 1)
   End Sub
   ''' <summary>
   ''' Turns the priority into its integer value and applies the same level rule.
   ''' </summary>
   Public Shared Sub WriteCommMsg(ByVal strMsg As String, ByVal intLogConfig As Integer, ByVal enumPriority As LogPriority)
      WriteCommMsg(strMsg, intLogConfig, CInt(enumPriority))
   End Sub
   ''' <summary>
   ''' The LogType argument is not used; the message goes to the COMM file under the level-1 rule.
   ''' </summary>
   Public Shared Sub WriteCommMsg(ByVal strMsg As String, ByVal intLogConfig As Integer, ByVal enumLogType As LogType)
      WriteCommMsg(strMsg, intLogConfig)
   End Sub
   ''' <summary>
   ''' Both enum values are converted with CInt; for example, OperationsAndErrorOnly against itself
   ''' compares 1 with 1, so the message is written.
   ''' </summary>
   Public Shared Sub WriteCommMsg(ByVal strMsg As String, ByVal enumConfig As AppBehaviourEnum, ByVal enumProgram As AppBehaviourEnum)
      WriteCommMsg(strMsg, CInt(enumConfig), CInt(enumProgram))
   End Sub


   ''' <summary>
   ''' Puts a Log folder next to the executing assembly. If reading its location throws, it falls
   ''' back to a fixed subfolder under the user's temp directory.
   ''' </summary>
   Private Function GetLogPath() As String
      Dim strPath As String
      Try
         strPath = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Log")
      Catch ex As Exception
         strPath = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "Renvolia", "Log")
      End Try

      Return strPath
   End Function

End Class

Public Class NetworkTools
   ''' <summary>
   ''' This will check to see if a machine is online by checking to see if it has a particular port open.
   ''' </summary>
   ''' <param name="HostIP">The IP address of the machine to be checked.</param>
   ''' <param name="HostPort">The port to be checked.</param>
   ''' <returns>True/False value indicating if an outside machine has a specific port open or not.</returns>
   ''' <remarks></remarks>
   Public Function IsWCFHostOnLine(ByVal HostIP As String, ByVal HostPort As Integer) As Boolean
      ' The socket is IPv4 and TCP only, so HostIP has to be an IPv4 address or a host name that
      ' resolves to one.
      Dim sock As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
      Try
         'set a 1/2 second receive/send time out
         'This allows for us to check the connection without making the PayLTool boot too slow.
         'In testing all connections connected instantly.
         'In order to speed up the time to verify the WCF, change the following timeout values in milliseconds.
         sock.ReceiveTimeout = 500
         sock.SendTimeout = 500
         Dim connectResult As IAsyncResult = sock.BeginConnect(HostIP, HostPort, Nothing, Nothing)
         ' The receive and send timeouts do not limit connecting, so WaitOne with SendTimeout (500
         ' ms) is what caps the wait. On timeout it returns False, and Finally disposes the
         ' socket.
         If Not connectResult.AsyncWaitHandle.WaitOne(sock.SendTimeout) Then
            Return False
         End If
         ' Throws SocketException if the connection was refused, which the Catch below turns into
         ' False.
         sock.EndConnect(connectResult)
         'send an empty byte, just to be evil
         sock.Send(New Byte(0) {})
         sock.Close()
         Return True
      Catch sockexception As System.Net.Sockets.SocketException
         Return False
      Catch fault As System.ServiceModel.EndpointNotFoundException
         Return False
      Finally
         ' Runs on every path, including the early return after a timeout.
         sock.Dispose()
      End Try
   End Function


End Class
Public Class clsProcessorsTerminals

   ''' <summary>
   ''' Flags values are powers of two that combine with Or and are tested with And. For example,
   ''' Status Or BatchClose is 1 + 1024 = 1025.
   ''' </summary>
   <Flags()> _
   Enum TerminalFeatures As Long
      None = 0
      Status = 1
      Pairing = 2
      BatchClose = 1024
      BatchTotals = 2048
      ProtocolType = 1024 * 1024
   End Enum

   <Flags()> _
   Enum ProcessorOptions As Long
      None = 0
      MerchantId = 1
      CompanyId = 2
      PromptForTip = 1024 * 4
      TelephoneMailOrder = 1024 * 8
      ManualEntry = 1024 * 16
      APIKey = 1024 * 1024
      TMSIPPort = 1024 * 1024 * 2
      MerchantTerminalNumber = 1024 * 1024 * 4
      UseSuppliedTransNo = 1024 * 1024 * 8
      TablePay = 1024 * 1024 * 1024
      ''' <summary>
      ''' The L suffixes make the multiplication run in Long; with Integer operands, 1024^4 would
      ''' overflow.
      ''' </summary>
      CreditDebit = 1024L * 1024L * 1024L * 1024L
   End Enum
End Class

Public Class clsPublicConst
   Public Const OPEN_SOLUTION_V1_RECPT_WD As Integer = 24
End Class

''' <summary>
''' Two pairs of reversible string transforms, one using TripleDES and one using Rijndael. Each
''' takes the UTF-16 bytes of the text, transforms them with a key and IV set by a private helper,
''' and returns Base64. Text encrypted with one pair must be decrypted with the same pair. Because
''' the key and IV never change, equal inputs give equal outputs.
''' </summary>
Public NotInheritable Class clsLocalSecUtils
   Public Function StrToSecStr3Des(ByVal strInput As String) As String
      Dim objAlg As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
      Dim objMemStream As New System.IO.MemoryStream()
      Dim objCryptoStream As System.Security.Cryptography.CryptoStream = Nothing
      Dim byInput As Byte()

      Try
         GetEncDecAlgorithm3Desc(objAlg)

         ' Encoding.Unicode uses two bytes per character. Example: "AB" gives 4 bytes, padded to
         ' one 8-byte block, which becomes 12 Base64 characters.
         byInput = System.Text.Encoding.Unicode.GetBytes(strInput)

         objCryptoStream = New System.Security.Cryptography.CryptoStream(objMemStream, objAlg.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

         objCryptoStream.Write(byInput, 0, byInput.Length)
         ' Writes the final padded block. Without it, the last block would be missing from
         ' objMemStream.
         objCryptoStream.FlushFinalBlock()

         Return (Convert.ToBase64String(objMemStream.ToArray))
      Catch ex As Exception
         Throw ex
      Finally
         If Not IsNothing(objCryptoStream) Then
            Try
               objCryptoStream.Close()
            Catch ex As Exception
            End Try
         End If

         If Not IsNothing(objMemStream) Then
            objMemStream.Close()
         End If
      End Try
   End Function

   ''' <summary>
   ''' Invalid Base64 raises FormatException, and a wrong key or damaged data usually raises
   ''' CryptographicException. Either way it is passed on to the caller.
   ''' </summary>
   Public Function SecStrToStr3Des(ByVal strInput As String) As String
      Dim objAlg As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
      Dim objMemStream As New System.IO.MemoryStream()

      Try
         GetEncDecAlgorithm3Desc(objAlg)

         Dim byInput As Byte() = System.Convert.FromBase64String(strInput)

         ' Decrypting in write mode collects the plaintext in objMemStream, which is read back
         ' once FlushFinalBlock has handled the padding.
         Dim objCryptoStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(objMemStream, objAlg.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
         objCryptoStream.Write(byInput, 0, byInput.Length)
         objCryptoStream.FlushFinalBlock()

         Return (System.Text.Encoding.Unicode.GetString(objMemStream.ToArray()))
      Catch ex As Exception
         Throw ex
      End Try
   End Function

   ''' <summary>
   ''' Sets a 24-byte key and an 8-byte IV, which matches TripleDES's 64-bit block.
   ''' </summary>
   Private Sub GetEncDecAlgorithm3Desc(ByRef objAlg As System.Security.Cryptography.TripleDESCryptoServiceProvider)
      Dim EncDecKey As Byte() = _
       {1, 2, 3, 4, 5, 6, 7, 8, _
        9, 10, 11, 12, 13, 14, 15, 16, _
        17, 18, 19, 20, 21, 22, 23, 24}

      Dim EncDecIV As Byte() = _
              {168, 158, 188, 20, 188, 45, 217, 137}

      objAlg.Key = EncDecKey
      objAlg.IV = EncDecIV
   End Sub

   ''' <summary>
   ''' Sets a 32-byte key and a 16-byte IV; the IV length matches Rijndael's default 128-bit block.
   ''' </summary>
   Private Sub GetEncDecAlgorithmR(ByRef objAlg As System.Security.Cryptography.SymmetricAlgorithm)
      Dim EncDecKey As Byte() = _
       {1, 2, 3, 4, 5, 6, 7, 8, _
        9, 10, 11, 12, 13, 14, 15, 16, _
        17, 18, 19, 20, 21, 22, 23, 24, _
        25, 26, 27, 28, 29, 30, 31, 32}

      Dim EncDecIV As Byte() = _
              {168, 158, 188, 20, 188, 45, 217, 137, _
               125, 111, 90, 138, 7, 219, 138, 160}

      objAlg.Key = EncDecKey
      objAlg.IV = EncDecIV
   End Sub

   Public Function StrToSecStrR(ByVal strInput As String) As String
      Dim alg As System.Security.Cryptography.SymmetricAlgorithm = New System.Security.Cryptography.RijndaelManaged()
      Dim encryptor As System.Security.Cryptography.ICryptoTransform = Nothing
      Dim csEncrypt As System.Security.Cryptography.CryptoStream = Nothing
      Dim msEncrypt As System.IO.MemoryStream = Nothing

      Try
         ' Create a new Rijndael object to be used to encrypt

         GetEncDecAlgorithmR(alg)

         ' Create an encryptor to perform the stream transform.
         encryptor = alg.CreateEncryptor()

         ' Create the streams used for encryption.
         msEncrypt = New System.IO.MemoryStream()
         csEncrypt = New System.Security.Cryptography.CryptoStream(msEncrypt, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)

         Dim byInput As Byte() = System.Text.Encoding.Unicode.GetBytes(strInput)

         csEncrypt.Write(byInput, 0, byInput.Length)
         csEncrypt.FlushFinalBlock()
         ' Closing also closes msEncrypt, but MemoryStream.ToArray still returns the bytes of a
         ' closed stream.
         csEncrypt.Close()

         Return (Convert.ToBase64String(msEncrypt.ToArray))
      Catch ex As Exception
         Throw ex
      Finally
         ' Clear wipes the key material held by the algorithm object once encryption is finished.
         alg.Clear()

         ' Clean things up.

         ' Close the streams.
         If Not IsNothing(csEncrypt) Then
            Try
               ' Closing an already closed stream is harmless, and any error from it is ignored.
               csEncrypt.Close()
            Catch ex As Exception

            End Try
         End If


         If Not IsNothing(msEncrypt) Then
            msEncrypt.Close()
         End If

         If Not IsNothing(encryptor) Then
            encryptor.Dispose()
         End If
      End Try
   End Function

   ''' <summary>
   ''' Reads the plaintext through a read-mode CryptoStream in chunks and decodes the collected
   ''' bytes as UTF-16.
   ''' </summary>
   Public Function SecStrToStrR(ByVal strInput As String) As String
      Dim alg As System.Security.Cryptography.SymmetricAlgorithm = New System.Security.Cryptography.RijndaelManaged
      Dim decryptor As System.Security.Cryptography.ICryptoTransform = Nothing
      Dim msDecrypt As System.IO.MemoryStream = Nothing
      Dim byOutput As Byte() = Nothing
      Dim msFinal As System.IO.MemoryStream = Nothing
      'Create the streams used for decryption.

      Dim csDecrypt As System.Security.Cryptography.CryptoStream = Nothing
      Try
         GetEncDecAlgorithmR(alg)

         ' Create a decrytor to perform the stream transform.
         decryptor = alg.CreateDecryptor()

         Dim byInput As Byte() = Convert.FromBase64String(strInput)
         msDecrypt = New System.IO.MemoryStream(byInput)

         csDecrypt = New System.Security.Cryptography.CryptoStream(msDecrypt, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
         msFinal = New System.IO.MemoryStream
         Dim intChars As Integer
         Do
            ' ReDim with an upper bound of 512 allocates 513 bytes, of which only 512 are filled
            ' per read.
            ReDim byOutput(512)
            intChars = csDecrypt.Read(byOutput, 0, 512)
            If intChars = 0 Then Exit Do
            msFinal.Write(byOutput, 0, intChars)
         Loop While intChars >= 512

         Return (System.Text.Encoding.Unicode.GetString(msFinal.ToArray()))
      Catch ex As Exception
         ' A bare Throw keeps the original stack trace.
         Throw
      Finally

         alg.Clear()

         If Not IsNothing(csDecrypt) Then
            Try
               csDecrypt.Close()
            Catch ex As Exception

            End Try
         End If

         If Not IsNothing(msDecrypt) Then
            msDecrypt.Close()
         End If

         If Not IsNothing(decryptor) Then
            decryptor.Dispose()
         End If

         If Not IsNothing(msFinal) Then
            msFinal.Close()
         End If
      End Try
   End Function
End Class

Public Class Tools
   ''' <summary>Alignment modes of a receipt line, as FormatString(width, text, mode) takes them.</summary>
   Public NotInheritable Class StringJustify
      ''' <summary>
      ''' Plain Integer constants 1 to 3; nothing here checks that a value passed as a mode is one
      ''' of them.
      ''' </summary>
      Public Const LEFT As Integer = 1
      Public Const RIGHT As Integer = 2
      Public Const CENTER As Integer = 3
   End Class
End Class

Namespace Global.WelbeRioTool
   ''' <summary>The logger under the name some programs use; PayLLogger does the work.</summary>
   Public Class WelbeRioLogger
      Inherits PayLTool.PayLLogger
   End Class
End Namespace
