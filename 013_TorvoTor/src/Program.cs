/*
 * Runs a local message service: Main reads one pipe-separated launch argument, sets static options
 * from it and starts an MsgSvr listener on the given port. Listener events come back through
 * cMsgListener_MessageProcessor, which sends requests to ProcessMessage, disconnects to
 * RemoveClientToken and configuration XML to ProcessConfigurationUpdate. ProcessMessage creates a
 * RequestProcessing handler for each request and tracks it in a shared list that RemoveClientToken
 * later disposes, by token or all at once when Main finishes. The static constructor hooks
 * assembly resolution so dependent DLLs can be found in directories above the executable.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using ZenbeVia;
using PayLTool;

namespace TorvoTor
{
    static class Program
    {
        #region API Constant Properties

        /// <summary>
        /// Logging option from launch field 9, copied into each handler before it processes a
        /// message; it is 0 when the field is absent or not a number.
        /// </summary>
        internal static int intLogProc;
        internal static int m_intServiceRequestNumber = 0;
        // Define global request serial number
        internal static bool m_PrintBatchClose = false;
        //Set Print batch close Report for Settlement
        private static System.Collections.ArrayList m_oClientTokensInstance =
           new System.Collections.ArrayList();

        internal static String __IP_ADDRESS = string.Empty;
        internal static Int32 __IP_PORT = 0;

        /// <summary>
        /// _isOnline, _manualTransaction and _manualTransactionForRegisister change in this file
        /// only through ProcessConfigurationUpdate; _isOnline starts true.
        /// </summary>
        internal static bool _isOnline = true;

        internal static bool _manualTransaction = false;

        internal static string _manualTransactionForRegisister = string.Empty;

        /// <summary>
        /// Launch fields 11 and 12 set _promptForTip and _telephoneMailOrder, and only when at
        /// least 13 fields are given.
        /// </summary>
        internal static bool _promptForTip = false;
        
        internal static bool _telephoneMailOrder = false;

        #endregion
       
        /// <summary>
        /// Registering in the static constructor puts the handler in place before Main runs, so
        /// dependent assemblies resolve from their first use.
        /// </summary>
        static Program()
        {
            // Make sure our support class libraries are correctly loaded (NOT XML loader!)
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// Expects exactly one argument of pipe-separated fields: field 0 is the local port, field
        /// 9 the logging option, fields 11 and 12 booleans, and fields 1 to 8 and 10 are not read
        /// here. "5000|a|b|c|d|e|f|g|h|2|x|true|false" listens on 5000 with logging option 2, tip
        /// prompting on and mail order off. Any failure sets exit code -1.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                if (args.Length == 1) //service port and message processor application
                {
                    string[] commandLineParameters = args[0].Split('|');

                    Int32 localPort;
                    // Fewer than two fields is rejected though only the port is read from them, so
                    // a lone "5000" fails.
                    if (commandLineParameters.Length >= 2)
                    {
                        //Start the local service with the provided port
                        if (!Int32.TryParse(commandLineParameters[0], out localPort))
                        {
                            PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");
                            Environment.ExitCode = -1;
                            return;
                        }

                        // Int32.TryParse writes 0 on failure, so an unreadable field 9 leaves
                        // intLogProc at 0.
                        if (commandLineParameters.Length >= 10)
                        {
                            // 9 = used as our current logging option...
                            Int32.TryParse(commandLineParameters[9], out intLogProc);
                        }

                        // bool.TryParse accepts only true or false, ignoring case and surrounding
                        // white space; any other text yields false.
                        if (commandLineParameters.Length >= 13)
                        {
                            // Indicates if we should simulate tip on signature by default
                            bool.TryParse(commandLineParameters[11], out _promptForTip);
                            bool.TryParse(commandLineParameters[12], out _telephoneMailOrder);                            
                        }

                    }
                    else
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                        Environment.ExitCode = -1;
                        return;
                    }

                    MsgSvr cMsgListener = new MsgSvr();
                    cMsgListener.PortToListen = localPort;
                    cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                    cMsgListener.Listen4Request(false);
                    // Once the listener call returns, the exit code becomes 0 and the empty token
                    // disposes every remaining handler.
                    Environment.ExitCode = 0;
                    RemoveClientToken("");
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                }
            }
            catch (Exception exp)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// INFO messages are logged at ERROR level; PROCESS stores the reply in e.ResponseValue;
        /// event types not listed go to the debug log.
        /// </summary>
        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.INFO:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.PROCESS:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.DISCONNECT:
                    RemoveClientToken(e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.CONFIGURATION:
                    ProcessConfigurationUpdate(e.MsgValue);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// With an empty token, every tracked handler is disposed. Otherwise only handlers whose
        /// TokenID matches are disposed and removed from the list, while non-matching handlers
        /// are kept. Errors during disposal are swallowed.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            for (int intLoopIndex = 0; intLoopIndex < m_oClientTokensInstance.Count; intLoopIndex++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[intLoopIndex]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        try
                        {
                            // Walks backward so RemoveAt does not shift entries not yet checked.
                            for (int intLoopIndex = m_oClientTokensInstance.Count - 1; intLoopIndex >= 0; intLoopIndex--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[intLoopIndex]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[intLoopIndex]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(intLoopIndex);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp.Message);
            }
        }

        /// <summary>
        /// Looks for the requested assembly's simple name plus .dll two directory levels above the
        /// executable's folder, then three levels above; for an executable in \a\b\c\d the
        /// candidates are \a\b\Name.dll and then \a\Name.dll. Returning null leaves the load
        /// failure to the runtime.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // See if we already know about this assembly in the currently executing dir...
            string pathToSearch = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            if (!System.IO.File.Exists(pathToSearch))
            {
                // See if we can locate it at..
                pathToSearch = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }

            if (File.Exists(pathToSearch))
            {
                return Assembly.LoadFrom(pathToSearch);
            }

            return null;
        }

        /// <summary>
        /// Returns the handler's reply, or an empty string after logging if creating or running the
        /// handler throws.
        /// </summary>
        private static string ProcessMessage(string MsgReq, String ClientTokenID)
        {
            string MsgRes = string.Empty;

            RequestProcessing oClienToken = null;
            try
            {
                #region LOOK UP OPEN TOKEN FOR THIS CONNECTION
                // oClienToken is always null at this check, so each request gets a new
                // RequestProcessing tracked under the connection's token until a disconnect for
                // that token or shutdown disposes it.
                if (oClienToken == null)
                {
                    oClienToken = new RequestProcessing();
                    oClienToken.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(oClienToken);
                }

                #endregion
                oClienToken.m_intLogProc = intLogProc;
                MsgRes = oClienToken.ProcessMessage(MsgReq);
                //........ clean if disconnect request received
                if (oClienToken.TokenID == "-1")
                {
                    // A handler whose TokenID reads "-1" after processing is disposed and removed
                    // at once instead of waiting for a disconnect event.
                    oClienToken.Dispose();
                    m_oClientTokensInstance.Remove(oClienToken);
                }
            }
            catch (Exception exp)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp);
                return "";
            }
            finally
            {
                oClienToken = null;
            }
            return MsgRes;
        }

        /// <summary>
        /// Process a configuration update given the update xml.
        /// </summary>
        /// <param name="configurationXml">Configuration xml.</param>
        private static void ProcessConfigurationUpdate(string configurationXml)
        {
            // Each setting changes only when the update reports it present, so omitted settings
            // keep their values; if the constructor throws, the exception is logged and no setting
            // changes.
            try
            {
                ProcessorRuntimeConfigurationUpdate configurationUpdate = new ProcessorRuntimeConfigurationUpdate(configurationXml);

                if (configurationUpdate.HasUseOfflineUpdate)
                {
                    // The inverse of UseOfflineMode is stored in _isOnline.
                    _isOnline = !configurationUpdate.UseOfflineMode;
                }

                if (configurationUpdate.HasUseManualCardEntryModeUpdate)
                {
                    _manualTransaction = configurationUpdate.UseManualCardEntryMode;
                }

                if (configurationUpdate.HasManualEntryModeForRegisterIdUpdate)
                {
                    _manualTransactionForRegisister = configurationUpdate.ManualCardEntryModeForRegisterId;
                }
            }
            catch (Exception exp)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp);
            }
        }
    }
}
