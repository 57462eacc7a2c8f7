'INI file location, configuration mode, and stored parameters in the ini file.
''' <summary>
''' Terminal settings read once from the shared XML configuration file.
''' </summary>
Public Module GlobalProperties
#Region "INI File Configuration"
    ''' <summary>
    ''' Change the value to pull the server/standalone information from a different location
    ''' </summary>
    ''' <remarks>
    ''' This value is for debugging purposes and should be left as ProgramData\Renvolia\Renvolia\Renvolia.ini.
    ''' </remarks>
    Public ReadOnly __ConfigurationFileName As String = IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Renvolia", "Renvolia", "Renvolia.ini")
    ''' <summary>
    ''' Standalone = 0
    ''' Server = 1
    ''' </summary>    
    Public Enum ConfigurationTypes
        Standalone = 0
        Server = 1
    End Enum

#Region "Configuration Properties"
    ''' <summary>
    ''' Each constant is the XML element name looked up with GetElementsByTagName, so the match is
    ''' case-sensitive and may sit at any depth under the root; the LogComm constant maps to an
    ''' element spelled "LogCom".
    ''' </summary>
    Public Const __ConfigurationOption_EnableCashierPrompt As String = "EnableCashierPrompt"
    Public Const __ConfigurationOption_ConfigurationType As String = "ConfigurationType"
    Public Const __ConfigurationOption_ConvType As String = "ConvType"
    Public Const __ConfigurationOption_Debug As String = "Debug"
    Public Const __ConfigurationOption_FileDropPath As String = "FileDropPath"
    Public Const __ConfigurationOption_HeartBeat As String = "HeartBeat"
    Public Const __ConfigurationOption_Location As String = "Location"
    Public Const __ConfigurationOption_LogComm As String = "LogCom"
    Public Const __ConfigurationOption_RenvoliaHost As String = "RenvoliaHost"
    Public Const __ConfigurationOption_RenvoliaPort As String = "RenvoliaPort"
    Public Const __ConfigurationOption_PrintECR As String = "PrintECR"
    Public Const __ConfigurationOption_BelriRenPort As String = "BelriRenPort"
    Public Const __ConfigurationOption_Register As String = "Register"
    Public Const __ConfigurationOption_Terminal As String = "TerminalId"

    ''' <summary>
    ''' These initial values stay in force whenever the file is missing or unreadable, an element is
    ''' absent or appears more than once, or its text fails to convert.
    ''' </summary>
    Public ConfigurationType As ConfigurationTypes = ConfigurationTypes.Standalone
    Public ConvType As String = String.Empty
    Public Debug As Boolean = False
    Public EnableCashierPrompt As Boolean = True
    Public FileDropPath As String = String.Empty
    Public HeartBeat As Boolean = False
    Public Location As String = String.Empty
    Public LogCom As Boolean = False
    Public RenvoliaHost As String = String.Empty
    Public RenvoliaPort As Integer = 0
    Public PrintECR As Boolean = False
    Public BelriRenPort As Integer = 0
    Public Register As String = String.Empty
    Public Terminal As String = String.Empty
#End Region
#End Region

    ''' <summary>
    ''' A Sub New inside a Module is its shared constructor, so the file is read once, just before
    ''' the first use of any member here; later edits to the file are not seen until the process
    ''' restarts.
    ''' </summary>
    Sub New()
        LoadConfiguration()
    End Sub

    Private Sub LoadConfiguration()
        ' The second argument is already an absolute path built from the common application data
        ' folder, and Path.Combine returns a rooted second argument unchanged, so the assembly's
        ' own folder plays no part here.
        Dim ConfigFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName( _
            Reflection.Assembly.GetExecutingAssembly.Location), __ConfigurationFileName)

        If System.IO.File.Exists(ConfigFileName) Then
            Try
                Dim xmlString As String = System.IO.File.ReadAllText(ConfigFileName)
                Dim iniDoc As New Xml.XmlDocument
                ' With no resolver, external DTDs and entities named in the file are not fetched
                ' while parsing.
                iniDoc.XmlResolver = Nothing
                ' Assigning InnerXml parses the text; malformed XML throws, the outer Catch
                ' swallows it, and every setting keeps its default.
                iniDoc.InnerXml = xmlString

                ' The document must have exactly one top-level node; an XML declaration or a
                ' comment beside the root counts as a second node and ends loading with all
                ' defaults.
                If iniDoc.ChildNodes.Count <> 1 Then 'Invalid ini file
                    Exit Sub
                ElseIf iniDoc.ChildNodes(0).ChildNodes.Count = 0 Then
                    Exit Sub
                End If


                'Load configuration

                If iniDoc.GetElementsByTagName(__ConfigurationOption_ConfigurationType).Count = 1 Then
                    ' Each option has its own Try, so a bad value skips only that option while the
                    ' rest still load.
                    Try : Dim xNode As Xml.XmlNode = iniDoc.GetElementsByTagName(__ConfigurationOption_ConfigurationType)(0)
                        ' Enum.Parse accepts either the member name ("Server") or its number
                        ' ("1"); the CInt result is then converted back to the enum on assignment.
                        ConfigurationType = CInt([Enum].Parse(GetType(ConfigurationTypes), xNode.InnerText)) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_ConvType).Count = 1 Then
                    Try : ConvType = iniDoc.GetElementsByTagName(__ConfigurationOption_ConvType)(0).InnerText : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_Debug).Count = 1 Then
                    ' Convert.ToBoolean accepts only "True" or "False", in any letter case and
                    ' with surrounding spaces; text such as "1" or "yes" throws and leaves the
                    ' default.
                    Try : Debug = Convert.ToBoolean(iniDoc.GetElementsByTagName(__ConfigurationOption_Debug)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_FileDropPath).Count = 1 Then
                    Try : FileDropPath = iniDoc.GetElementsByTagName(__ConfigurationOption_FileDropPath)(0).InnerText : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_HeartBeat).Count = 1 Then
                    Try : HeartBeat = Convert.ToBoolean(iniDoc.GetElementsByTagName(__ConfigurationOption_HeartBeat)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_Location).Count = 1 Then
                    Try : Location = iniDoc.GetElementsByTagName(__ConfigurationOption_Location)(0).InnerText : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_LogComm).Count = 1 Then
                    Try : LogCom = Convert.ToBoolean(iniDoc.GetElementsByTagName(__ConfigurationOption_LogComm)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_RenvoliaHost).Count = 1 Then
                    Try : RenvoliaHost = iniDoc.GetElementsByTagName(__ConfigurationOption_RenvoliaHost)(0).InnerText : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_RenvoliaPort).Count = 1 Then
                    ' Non-numeric text, such as "abc", throws inside Convert.ToInt32 and leaves
                    ' the port at 0.
                    Try : RenvoliaPort = Convert.ToInt32(iniDoc.GetElementsByTagName(__ConfigurationOption_RenvoliaPort)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_PrintECR).Count = 1 Then
                    Try : PrintECR = Convert.ToBoolean(iniDoc.GetElementsByTagName(__ConfigurationOption_PrintECR)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_BelriRenPort).Count = 1 Then
                    Try : BelriRenPort = Convert.ToInt32(iniDoc.GetElementsByTagName(__ConfigurationOption_BelriRenPort)(0).InnerText) : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_Register).Count = 1 Then
                    Try : Register = iniDoc.GetElementsByTagName(__ConfigurationOption_Register)(0).InnerText : Catch ex As Exception : End Try
                End If
                If iniDoc.GetElementsByTagName(__ConfigurationOption_Terminal).Count = 1 Then
                    Try : Terminal = iniDoc.GetElementsByTagName(__ConfigurationOption_Terminal)(0).InnerText : Catch ex As Exception : End Try
                End If
                ' Unlike the other flags, this one defaults to True, so it stays on unless the
                ' element exists and reads "False".
                If iniDoc.GetElementsByTagName(__ConfigurationOption_EnableCashierPrompt).Count = 1 Then
                    Try : EnableCashierPrompt = Convert.ToBoolean(iniDoc.GetElementsByTagName(__ConfigurationOption_EnableCashierPrompt)(0).InnerText) : Catch ex As Exception : End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
End Module
