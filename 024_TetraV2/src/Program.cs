/*
 * Starts a message server on a port read from one pipe-separated launch argument, and gives each
 * incoming request a new RequestProcessor tagged with the sender's client token. The processors
 * stay in one static list until their connection closes, they set their token to "-1", or the
 * listener returns and the list is emptied. The static constructor hooks assembly resolution
 * first, so dependent DLLs can load from folders above the executable. The exit code is 0 after
 * the listener returns and -1 on a bad argument or an exception.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using ZenbeVia;
using PayLComm;
using PayLTool;
using System.Linq;

namespace TetraV2
{
    internal static class Program
    {
        #region Variables
        internal static int _loggingLevel = 0;
        /// <summary>
        /// Holds the live RequestProcessor instances, and RemoveClientToken casts every entry to
        /// that type, so nothing else may be added.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        #endregion Variables

        #region Constructor
        static Program()
        {
            // Resolves dependent assemblies from the parent folders of the executable
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(GetAssemblyPath);
        }
        #endregion Constructor

        #region Events
        private static Assembly GetAssemblyPath(Object sender, ResolveEventArgs args)
        {
            // The first candidate is two levels above the executable's folder, named from the
            // simple assembly name without version or culture: with the exe in root\a\b\c, a
            // request for "Foo, Version=..." looks for root\a\Foo.dll.
            string sFilePath = Path.Combine((Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName), new AssemblyName(args.Name).Name + ".dll");
            // Falls back one level higher, which is root\Foo.dll in that example.
            if (!File.Exists(sFilePath))
                sFilePath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(sFilePath))
                return null;

            return Assembly.LoadFrom(sFilePath);
        }
        #endregion Events

        #region Methods
        private static void Main(string[] args)
        {
            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                // Fields are positional: field 0 is the listen port and field 9 the optional log
                // level, while the key=value fields below are found by prefix anywhere in the
                // list. For example, "5000|x" gives port 5000 and log level 0.
                string[] oArgs = args[0].Split('|');

                Int32 lPortToListen;
                if (oArgs.Length >= 2)
                {
                    if (!Int32.TryParse(oArgs[0], out lPortToListen))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (oArgs.Length >= 10)
                    {
                        // A non-numeric tenth field leaves _loggingLevel at 0, because TryParse
                        // writes 0 on failure.
                        Int32.TryParse(oArgs[9], out _loggingLevel);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }


                // Returns the text after the last '=', or an empty string for null, blank or
                // '='-less input, so "apiauthkey=ab=c" yields "c".
                Func<string, string> oDataExtractor = (param => (string.IsNullOrWhiteSpace(param) == false && param.Contains("=")) ? param.Substring(param.LastIndexOf('=') + 1) : string.Empty);

                // The field is lowercased before the prefix test, so "ApiAuthKey=..." also
                // matches. FirstOrDefault gives null when no field matches, and the extractor
                // turns that into an empty string.
                string sAuthkeyString = oArgs.FirstOrDefault(x => x.ToLower().StartsWith("apiauthkey="));
                oDataExtractor(sAuthkeyString);

                string sMerchantidString = oArgs.FirstOrDefault(x => x.ToLower().StartsWith("merchantid="));
                oDataExtractor(sMerchantidString);

                string sGcserverString = oArgs.FirstOrDefault(x => x.ToLower().StartsWith("gcserver="));
                oDataExtractor(sGcserverString);

                MsgSvr oMsgListener = new MsgSvr();
                oMsgListener.PortToListen = lPortToListen;
                oMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(MsgListener_MessageProcessor);
                oMsgListener.Listen4Request(false);
                Environment.ExitCode = 0;

                // Once the listener has returned, an empty token disposes and clears every
                // processor still tracked.
                RemoveClientToken(string.Empty);
            }
            catch (Exception exp)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp);
                Environment.ExitCode = -1;
            }
        }
        private static void MsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Request:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.Log:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.ConnClosed:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }
        /// <summary>
        /// A non-empty token disposes and removes only matching processors; other clients'
        /// processors stay tracked.
        /// </summary>
        private static void RemoveClientToken(string tokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(tokenID))
                    {
                        try
                        {
                            // If a Dispose throws, the empty catch ends the loop silently and
                            // Clear is skipped, so the remaining entries stay in the list.
                            for (int index = 0; index < m_oClientTokensInstance.Count; index++)
                            {
                                ((RequestProcessor)m_oClientTokensInstance[index]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Walks backwards so RemoveAt does not shift the entries still to be
                            // visited. Several processors can share one token, and every match is
                            // removed.
                            for (int index = m_oClientTokensInstance.Count - 1; index >= 0; index--)
                            {
                                if (((RequestProcessor)m_oClientTokensInstance[index]).TokenID == tokenID)
                                {
                                    ((RequestProcessor)m_oClientTokensInstance[index]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(index);
                                }
                            }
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
        /// Builds a fresh processor for every message, so one client token can own several at once,
        /// and RemoveClientToken later disposes them together.
        /// </summary>
        private static string ProcessMessage(string requestData, string clientTokenID)
        {
            ProcessorRequestParamCrDB oRequestParamCrDB = new ProcessorRequestParamCrDB();

            // This parse runs outside the try block, so an exception from it propagates to
            // MsgListener_MessageProcessor instead of being logged here.
            oRequestParamCrDB.DeSerializeXMLRequest(requestData);

            RequestProcessor oProcessorInstance = null;

            string result = String.Empty;

            try
            {
                if (oProcessorInstance == null)
                {
                    oProcessorInstance = new RequestProcessor();
                    oProcessorInstance.TokenID = clientTokenID;
                    m_oClientTokensInstance.Add(oProcessorInstance);
                }

                oProcessorInstance._loggingLevel = _loggingLevel;
                result = oProcessorInstance.ProcessMessage(requestData);

                // A processor that sets its token to "-1" while processing is disposed and dropped
                // at once, rather than waiting for its connection to close.
                if (oProcessorInstance.TokenID == "-1")
                {
                    oProcessorInstance.Dispose();
                    m_oClientTokensInstance.Remove(oProcessorInstance);
                }
            }
            catch (Exception exp)
            {
                // On failure the caller gets an empty reply, and the processor already added stays
                // in the list until RemoveClientToken removes it.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exp);
                return "";
            }
            finally
            {
                oProcessorInstance = null;
            }

            return result;
        }
        #endregion Methods
    }
}
