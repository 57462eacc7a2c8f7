/*
 * Runs the processor as a local message server. Main parses one '|'-separated launch argument for
 * the listening port and a few options, then starts a MsgSvr whose events are routed by
 * cMsgListener_MessageProcessor. Each request message is handled by a new RequestProcessing
 * instance, which is kept in a shared list tagged with its client token. RemoveClientToken
 * disposes those instances for one token, or all of them at shutdown. Configuration updates
 * overwrite the static mode flags, and a static constructor hooks assembly resolution so
 * dependencies can load from folders above the executable.
 */
using ZenbeVia;
using PayLTool;
using System;
using System.Collections;
using System.IO;
using System.Reflection;

namespace ca.renvolia.paymentprocessors.Quanedor
{
    internal static class Program
    {
        /// <summary>
        /// Read from launch field index 9; it stays 0 if that field is missing or is not an
        /// integer, and it is copied onto each RequestProcessing before the instance runs.
        /// </summary>
        internal static int intLogProc = 0;
        internal static bool m_PrintBatchClose = false;
        internal static int m_intServiceRequestNumber = 0;
        /// <summary>
        /// Holds every RequestProcessing created by ProcessMessage, each tagged with its client
        /// token, until RemoveClientToken disposes it; entries are cast back from object on use.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        // Quanedor (PaylPaymentProcessor) Configuration
        internal static string __IP_ADDRESS = String.Empty;
        internal static int __IP_PORT = 0;
        /// <summary>
        /// Starts online; only a configuration update that carries an offline-mode value changes
        /// it.
        /// </summary>
        internal static bool _isOnline = true;
        internal static Boolean _manualTransaction = false;
        internal static String _manualTransactionForRegisister = string.Empty;
        internal static bool _promptForTip = false;
        internal static bool _telephoneMailOrder = false;

        static Program()
        {
            // Registered in the static constructor so the resolver is active before Main runs.
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        static void Main(string[] args)
        {
            try
            {
                // Exactly one argument is expected, because all settings arrive packed into a
                // single '|'-separated string.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                string[] arrTcpParameters = (args[0].Split(new char[] { (char)('|') }));

                int val;

                // Two fields are the minimum; later fields are read only when the string is long
                // enough. For example, a 10-field string sets intLogProc but leaves the tip and
                // mail-order flags false.
                if (arrTcpParameters.Length >= 2)
                {

                    if (!int.TryParse(arrTcpParameters[0], out val))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (arrTcpParameters.Length >= 10)
                        int.TryParse(arrTcpParameters[9], out intLogProc);

                    if (arrTcpParameters.Length >= 13)
                    {
                        // bool.TryParse accepts "true"/"false" in any case; an unparsable value
                        // sets the flag to false.
                        bool.TryParse(arrTcpParameters[11], out _promptForTip);
                        bool.TryParse(arrTcpParameters[12], out _telephoneMailOrder);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                //Create a listener
                MsgSvr cMsgListener = new MsgSvr
                {
                    PortToListen = val
                };

                // Register the event handler that will process messages sent by the main process.
                cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
                // Once Listen4Request returns, the exit code is set to success and every
                // RequestProcessing still tracked is disposed.
                cMsgListener.Listen4Request(false);

                Environment.ExitCode = 0;
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                Environment.ExitCode = -1;
                return;
            }
        }

        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.MESSAGE:
                    // The string returned by ProcessMessage becomes the reply; an empty string
                    // means the failure was logged there.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.DEBUG:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.OTHER:
                    // An OTHER event ends a client's session, so that client's tracked instances
                    // are disposed and removed.
                    RemoveClientToken(e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.CONFIGURATION_UPDATE:
                    ProcessConfigurationUpdate(e.MsgValue);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    // An empty token means dispose everything and clear the list. If any Dispose
                    // throws, the exception is swallowed and Clear is skipped.
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Iterates backwards so RemoveAt does not shift entries not yet
                            // visited; several entries with the same token are all removed.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }

                            // Only the matching entries are disposed and removed, so entries with
                            // other tokens stay tracked.
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
            }
        }

        /// <summary>
        /// This method is used to instruct the runtime on the location of assemblies that the application relies on.  THe default behaviour only loks into the
        /// application's 'bin' folder.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks two folders above the executable's folder: for an executable in X\a\b\c the
            // candidate is X\a\<name>.dll, and the fallback below tries three levels up,
            // X\<name>.dll.
            string filePath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName,
                new AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(filePath))
            {
                filePath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName,
                    new AssemblyName(args.Name).Name + ".dll");
            }

            // Returning null leaves the load to fail as it would without this handler.
            if (!File.Exists(filePath))
                return null;

            return Assembly.LoadFrom(filePath);
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB oRequest = new ProcessorRequestParamCrDB();
            oRequest.DeSerializeXMLRequest(MsgReq);

            RequestProcessing objReq = null;
            string ProcessMsgRes = string.Empty;

            try
            {
                // objReq is always null at this point, so every message gets a new
                // RequestProcessing that is added to the shared list under the caller's token.
                if (objReq == null)
                {
                    objReq = new RequestProcessing();
                    objReq.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(objReq);
                }

                objReq.m_intLogProc = intLogProc;
                ProcessMsgRes = objReq.ProcessMessage(MsgReq);

                // When processing leaves TokenID as "-1", the instance is disposed and dropped at
                // once instead of waiting for RemoveClientToken.
                if (objReq.TokenID == "-1")
                {
                    objReq.Dispose();
                    m_oClientTokensInstance.Remove(objReq);
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and answered with an empty string; an instance already
                // added stays in the list until its token is removed.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                return "";
            }
            finally
            {
                objReq = null;
            }

            return ProcessMsgRes;
        }

        private static void ProcessConfigurationUpdate(string configurationXml)
        {
            try
            {
                var config = new ProcessorRuntimeConfigurationUpdate(configurationXml);
                // Each setting is applied only when the update carries it, so absent values keep
                // their previous state; the offline-mode value is inverted into _isOnline.
                if (config.HasUseOfflineUpdate)
                    _isOnline = !((ProcessorRuntimeConfiguration)(config)).UseOfflineMode;

                if (config.HasUseManualCardEntryModeUpdate)
                    _manualTransaction = ((ProcessorRuntimeConfiguration)(config)).UseManualCardEntryMode;

                if (config.HasManualEntryModeForRegisterIdUpdate)
                    _manualTransactionForRegisister = ((ProcessorRuntimeConfiguration)(config)).ManualCardEntryModeForRegisterId;
            }
            catch (Exception ex)
            {
                // A failure here leaves in place any settings that were applied before it.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                return;
            }
        }
    }
}
