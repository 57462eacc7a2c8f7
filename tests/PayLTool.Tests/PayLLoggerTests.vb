Imports System.IO
Imports PayLTool

''' <summary>
''' Tests PayLLogger by reading back the dated log files it writes into the Log folder beside the
''' assembly. Each test tags its lines with a fresh GUID, so lines from other runs in the same file
''' don't interfere.
''' </summary>
Public Class PayLLoggerTests
    ''' <summary>
    ''' Builds the file name from the prefix and day; "COMM" today gives COMM_ followed by today's
    ''' yyyy-MM-dd date and .log. A missing file reads as empty.
    ''' </summary>
    Private Shared Function LogText(ByVal strPrefix As String, Optional ByVal dateDay As Date? = Nothing) As String
        Dim strFile = Path.Combine(Path.GetDirectoryName(GetType(PayLLogger).Assembly.Location), "Log",
                                   strPrefix & "_" & If(dateDay, Now).ToString("yyyy-MM-dd") & ".log")
        Return If(File.Exists(strFile), File.ReadAllText(strFile), "")
    End Function

    <Fact>
    Public Sub LinesLandInTheLogFileOfTheirTypeInTheLogFolderBesideTheAssembly()
        Dim strId = Guid.NewGuid().ToString("N")
        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "declined " & strId)
        PayLLogger.WriteLog(PayLLogger.LogType.INFORMATION, "started " & strId)

        ' The pattern expects a millisecond timestamp, a tab, a non-blank field that may be
        ' padded, another tab, then the message.
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}\t\S+\s*\tdeclined " & strId, LogText("ERROR"))
        ' INFORMATION lines are expected in the DEBUG file.
        Assert.Contains("started " & strId, LogText("DEBUG"))
        Assert.DoesNotContain("started " & strId, LogText("ERROR"))
    End Sub

    <Fact>
    Public Sub ALineWithAnEarlierLogTimeLandsInTheFileOfThatDay()
        Dim strId = Guid.NewGuid().ToString("N")
        ' 23:00 yesterday, so the passed log time, not the clock, must choose the file.
        Dim dateYesterday As Date = Today.AddDays(-1).AddHours(23)
        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "late " & strId, CType(dateYesterday, Date?))

        Assert.Contains(dateYesterday.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab, LogText("ERROR", dateYesterday))
        Assert.Contains("late " & strId, LogText("ERROR", dateYesterday))
        Assert.DoesNotContain("late " & strId, LogText("ERROR"))
    End Sub

    <Fact>
    Public Sub CommMessagesAreWrittenOnlyWhenTheConfiguredLevelReachesTheirs()
        Dim strId = Guid.NewGuid().ToString("N")
        PayLLogger.WriteCommMsg("on " & strId, 1)
        PayLLogger.WriteCommMsg("off " & strId, 0, 1)

        Assert.Contains("on " & strId, LogText("COMM"))
        Assert.DoesNotContain("off " & strId, LogText("COMM"))
    End Sub
End Class
