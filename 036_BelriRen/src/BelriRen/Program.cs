/*
 * Starts the bridge process. It fixes the thread culture to en-US, quits if another process with
 * the same name is running, hides the console on Windows, loads Renvolia.ini, picks a converter by
 * the ConvType setting and hands it to MsgSvr, which listens on the configured port and raises
 * MessageProcessor for each request. ReadSetting fills the static fields that InitConvProcObject
 * uses, and converters read the internal date and time formats, so ReadSetting must run before any
 * converter is built. Any startup exception is written to the console and the log, and the exit
 * code is set to -1.
 */
using System;
using System.IO;
using System.Globalization;
using System.Runtime.InteropServices;
using WelbeRioTool;
using BeldeTra;
using ZenbeVia;
using System.Threading;
using System.Diagnostics;

namespace BelriRen
{
    class Program
    {
        /// <summary>
        /// ShowWindow command values; only SW_HIDE is used.
        /// </summary>
        const int SW_HIDE = 0;
        const int SW_SHOW = 5;

        [DllImport("kernel32.dll")]
        static extern IntPtr GetConsoleWindow();

        [DllImport("user32.dll")]
        private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        /// <summary>
        /// Port the local server listens on, parsed from BelriRenPort.
        /// </summary>
        static int m_intSvrPort;
        /// <summary>
        /// Host service port, parsed from RenvoliaPort and passed to the constructor of each
        /// converter.
        /// </summary>
        static int m_intPm3HostPort;
        static string m_strMirenoHost = string.Empty;        
        static string m_SSLMode;

        /// <summary>
        /// Set to true only by the InitConvProcObject case that also fills m_Converter; nothing
        /// else shown changes it.
        /// </summary>
        internal static bool m_RequireResponseACK = false;

        internal static string m_strConvType = string.Empty;
        static string m_SSLCertFPath = string.Empty;
        static string m_SSLCertPwd = string.Empty;

        internal static string m_DateFormat = "MM/dd/yyyy";
        internal static string m_TimeFormat = "HH:mm:ss";
        /// <summary>
        /// Stays null unless that same case in InitConvProcObject runs.
        /// </summary>
        internal static AbstractConverter m_Converter = null;
        /// <summary>
        /// Parsed from RemoveDiacritics; it stays false when the setting is absent or unparsable.
        /// </summary>
        internal static bool m_removeDiacritics = false;

        static void Main(string[] args)
        {
            // en-US makes parsing and formatting that take no explicit culture, such as IsNumeric,
            // use '.' for decimals and ',' for grouping.
            CultureInfo ci = new CultureInfo("en-US");

            Thread.CurrentThread.CurrentCulture = ci;
            Thread.CurrentThread.CurrentUICulture = ci;
            
            try
            {
                WelbeRioLogger pLog = new WelbeRioLogger();

                // The array includes the current process, so a length above 1 means another copy
                // is already running, and this one returns with the default exit code 0.
                Process[] pname = Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName);

                // Allow only one instance to run.
                if (pname.Length > 1)
                {
                    return;
                }

                // kernel32/user32 exist only on Windows
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                {
                    // Hides the console window; the platform check guards these imports, which
                    // exist only on Windows.
                    ShowWindow(GetConsoleWindow(), SW_HIDE);
                }

                // Must run before InitConvProcObject, which reads m_strConvType and the host
                // fields that this method sets.
                ReadSetting();

                AbstractConverter ConvProcessor = Program.InitConvProcObject();

                //if convertor is null here, something went wrong somewhere in InitConvProcObject()
                if (ConvProcessor == null)
                {
                    return;
                }

#region Read memory settings
                MsgSvr msgsvr = new MsgSvr();
                MsgSvr.SvrCnnProperties ConvSetting = new MsgSvr.SvrCnnProperties();
                ConvSetting.PortToListen = m_intSvrPort;
                ConvSetting.SSLCertPath = m_SSLCertFPath;
                ConvSetting.SSLPwd = m_SSLCertPwd;
                ConvSetting.SSLMode = m_SSLMode;
#endregion

                // Framing indicators and client encoding come from the converter, so the server
                // splits and decodes requests the way that converter expects.
                ConvSetting.ReqStartMsgIndicator = ConvProcessor.InputMsgStartIndicator;
                ConvSetting.ReqEndMsgIndicator = ConvProcessor.InputMsgEndIndicator;
                ConvSetting.RespStartMsgIndicator = ConvProcessor.OutputMsgStartIndicator;
                ConvSetting.RespEndMsgIndicator = ConvProcessor.OutputMsgEndIndicator;
                ConvSetting.ClientEncode = ConvProcessor.ClientEncoding;

                // Every request MsgSvr receives is routed to this converter's handler.
                msgsvr.MessageProcessor += new EventHandler<MsgDataEvent>(ConvProcessor.cMsgListener_MessageProcessor);
                // Exit code 0 is set only after Listen4Request returns without throwing.
                msgsvr.Listen4Request(false, ConvSetting);
                Environment.ExitCode = 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                WelbeRioLogger.WriteDebugMsg(ex.Message);
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, ex.Message);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Locates Renvolia.ini in the common application data subfolder when the file exists
        /// there, otherwise in the current directory; a security error while building the path also
        /// falls back to the current directory. BelriRenPort, RenvoliaPort, RenvoliaHost and
        /// ConvType are required and throw when empty, and the two ports also throw from int.Parse
        /// when they aren't integers. The other settings are optional and keep their defaults when
        /// blank.
        /// </summary>
        static void ReadSetting()
        {
            string fName = string.Empty;

            try
            {
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    fName = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Renvolia\\Renvolia\\Renvolia.ini";

                    if (!File.Exists(fName))
                    {
                        fName = Environment.CurrentDirectory + "\\Renvolia.ini";
                    }
                }
                else
                {
                    fName = Environment.CurrentDirectory + "\\Renvolia.ini";
                }
            }
            catch (Exception ex)
            {
                //Got a security error trying to build path to program data folder, log error and then use current path
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, ex.Message);

                fName = Environment.CurrentDirectory + "\\Renvolia.ini";
            }

            if (File.Exists(fName))
            {
                string strConfigData = File.ReadAllText(fName);

                string strPortSvr = MsgTool.GetXMLTagValue(strConfigData, "BelriRenPort");

                if (String.IsNullOrEmpty(strPortSvr))
                {
                    throw new Exception("Invalid setup value (BelriRenPort)");
                }
                else
                {
                    m_intSvrPort = int.Parse(strPortSvr);
                }

                strPortSvr = MsgTool.GetXMLTagValue(strConfigData, "RenvoliaPort");
                if (String.IsNullOrEmpty(strPortSvr))
                {
                    throw new Exception("Invalid setup value (RenvoliaPort)");
                }
                else
                {
                    m_intPm3HostPort = int.Parse(strPortSvr);
                }

                m_strMirenoHost = MsgTool.GetXMLTagValue(strConfigData, "RenvoliaHost");
                if (String.IsNullOrEmpty(m_strMirenoHost))
                {
                    throw new Exception("Invalid setup value (RenvoliaHost)");
                }

                string removeDiacritics = MsgTool.GetXMLTagValue(strConfigData, "RemoveDiacritics");
                if (!String.IsNullOrEmpty(removeDiacritics))
                {
                    // TryParse writes false on failure, so an unreadable value turns diacritic
                    // removal off.
                    bool.TryParse(removeDiacritics, out m_removeDiacritics);
                }

                #region Date/time format setting
                string strDateFormat = MsgTool.GetXMLTagValue(strConfigData, "DateFormat");
                if (!String.IsNullOrEmpty(strDateFormat))
                {
                    m_DateFormat = strDateFormat;
                    
                    WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "Date format override => " + strDateFormat);
                }

                string strTimeFormat = MsgTool.GetXMLTagValue(strConfigData, "TimeFormat");
                if (!String.IsNullOrEmpty(strTimeFormat))
                {
                    m_TimeFormat = strTimeFormat;
                    
                    WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "Time format override => " + strTimeFormat);
                }
                #endregion

                strPortSvr = MsgTool.GetXMLTagValue(strConfigData, "Debug");
                if (!String.IsNullOrEmpty(strPortSvr))
                {
                    // Any value other than true or false, in any letter case, sets
                    // EnableDebugLogging to false.
                    bool.TryParse(strPortSvr, out WelbeRioLogger.EnableDebugLogging);
                }

                m_strConvType = MsgTool.GetXMLTagValue(strConfigData, "ConvType");
                if (String.IsNullOrEmpty(m_strConvType))
                {
                    throw new Exception("Invalid setup value (ConvType)");
                }

                //Set FileDrop setting read from config file
                Converter_FileDrop.FileDropPath = MsgTool.GetXMLTagValue(strConfigData, "FileDropPath");

                #region Read SSL Setting
                m_SSLMode = MsgTool.GetXMLTagValue(strConfigData, "SSLMode");

                // Certificate path and password are read only when SSLMode is set. A path that is
                // given but not found on disk stops startup, while a blank path is allowed.
                if (!String.IsNullOrEmpty(m_SSLMode))
                {
                    m_SSLCertFPath = MsgTool.GetXMLTagValue(strConfigData, "CertPath");

                    if (!String.IsNullOrEmpty(m_SSLCertFPath))
                    {
                        if (!File.Exists(m_SSLCertFPath))
                        {
                            throw new ArgumentException("Server certificate file missing");
                        }
                    }

                    m_SSLCertPwd = MsgTool.GetXMLTagValue(strConfigData, "CertPwd");
                }
                #endregion
            }
            else
            {
                throw (new Exception("Configuration file is missing"));
            }
        }

        /// <summary>
        /// Matches ConvType without regard to case by lowering it first. Each known name builds its
        /// converter with the host and port from ReadSetting; an unknown name logs an error and
        /// returns null, and Main then exits without starting the server.
        /// </summary>
        static AbstractConverter InitConvProcObject()
        {
            WelbeRioLogger.WriteDebugMsg("m_strConvType: " + m_strConvType);

            switch (m_strConvType.ToLower())
            {
                case "filedrop":
                    {
                        return (new Converter_FileDrop(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "precidia":
                    {
                        return (new Converter_Precidia(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "sharp":
                    {
                        return (new Converter_Sharp(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "ingenico":
                    {
                        return (new Converter_IngenicoICT250(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "positouch":
                    {
                        return (new Converter_POSiTouch(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "fendazo":
                    {
                        return (new Converter_Fendazo(m_strMirenoHost, m_intPm3HostPort));
                    }

                case "tender retail":
                    {
                        // Only this converter turns on response acknowledgment, and it is also
                        // published through m_Converter.
                        m_RequireResponseACK = true;
                        m_Converter = new Converter_TenderRetail(m_strMirenoHost, m_intPm3HostPort);
                        return m_Converter;
                    }

                case "pax":
                    {
                        return (new Converter_PAX(m_strMirenoHost, m_intPm3HostPort));
                    }

                default:
                    {
                        WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, "Invalid conversion type");
                        return null;
                    }
            }
        }

        /// <summary>
        /// Uses the current culture, which Main set to en-US, so "1,5" parses as 15 because commas
        /// are read as group separators.
        /// </summary>
        public static bool IsNumeric(string text)
        {
            double test;
            return double.TryParse(text, out test);
        }
    }
}
