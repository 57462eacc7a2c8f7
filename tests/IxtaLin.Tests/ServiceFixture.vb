Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A fresh installation in the test folder: the SQL Server stand-in (browser on UDP 1434, data in a
''' temporary folder) and the central web-service stand-in (port 3333, where the service's Main
''' looks for it) run in this process; the service runs as mono-service runs it, on its seeded POS
''' port 32000, which clsIxtaLin's defaults and CommunicationController use. Ports 1434, 3333 and
''' 32000 must be free.
''' </summary>
Public NotInheritable Class ServiceFixture
    Implements IDisposable

    Public Shared ReadOnly InstallDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public Const Port As Integer = 32000
    Private ReadOnly dataDir As String = Path.Combine(Path.GetTempPath(), "ixtalin-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sqlServer As SqlServerStandIn.Server
    Private ReadOnly webService As PayLinqWebServiceStandIn.Server
    Private ReadOnly service As Process

    Public Sub New()
        If IsListening() Then Throw New InvalidOperationException("Port 32000 is in use: stop the service that runs there first")
        sqlServer = New SqlServerStandIn.Server(dataDir)
        sqlServer.Start(0)
        webService = New PayLinqWebServiceStandIn.Server(3333)
        webService.Start()
        If Directory.Exists(Path.Combine(InstallDir, "Data")) Then Directory.Delete(Path.Combine(InstallDir, "Data"), True)

        Dim start As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(dataDir, "beldetra.lock") & " " & Path.Combine(InstallDir, "BeldeTra.exe"))
        start.UseShellExecute = False
        start.WorkingDirectory = InstallDir
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(start)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not IsListening()
            If service.HasExited OrElse watch.ElapsedMilliseconds > 60000 Then
                Dispose()
                Throw New InvalidOperationException("The service did not open port 32000")
            End If
            Thread.Sleep(250)
        End While
    End Sub

    Private Shared Function IsListening() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not service Is Nothing AndAlso Not service.HasExited Then service.Kill()
        Catch ex As InvalidOperationException
        End Try
        ' The processor that the service launched from this folder.
        Dim processor As String = Path.Combine(InstallDir, "IngenicoNUA.exe")
        For Each dir As String In Directory.GetDirectories("/proc").Where(Function(d) Char.IsDigit(Path.GetFileName(d)(0)))
            Try
                If File.ReadAllText(Path.Combine(dir, "cmdline")).Contains(processor) Then Process.GetProcessById(CInt(Path.GetFileName(dir))).Kill()
            Catch ex As Exception
            End Try
        Next
        webService.Dispose()
        sqlServer.Dispose()
        Try
            Directory.Delete(dataDir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' Answers the modal dialogs that a job opens on this thread (message boxes, prompts) with the
''' given result, after Fill has entered what a cashier would, and keeps their captions. With None,
''' the dialogs are left to close themselves.
''' </summary>
Public NotInheritable Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Captions As New List(Of String)
    Public Fill As Action(Of System.Windows.Forms.Form) = Sub(f)
                                                          End Sub
    Private ReadOnly timer As New System.Windows.Forms.Timer With {.Interval = 200}

    Public Sub New(ByVal answer As System.Windows.Forms.DialogResult)
        AddHandler timer.Tick, Sub()
                                   For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                       If f.Modal Then
                                           Captions.Add(f.Text)
                                           Fill(f)
                                           If answer <> System.Windows.Forms.DialogResult.None Then f.DialogResult = answer
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
