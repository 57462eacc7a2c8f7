/*
 * Hosts the IngenicoNUA platform behind a message server. Main parses one pipe-delimited launch
 * argument for the port, logging level, receipt printing and country, and sets RequestProcessing
 * statics. Each incoming request then goes to a fresh RequestProcessing instance kept in a shared
 * list tagged by client token. Instances are disposed when a transaction reports its end, when the
 * server closes a token context, or all together at shutdown. A static constructor hooks assembly
 * resolution so that unresolved assemblies are looked up above the executable's folder.
 */
using ZenbeVia;
using PayLTool;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace IngenicoNUA
{
    // ReSharper disable InconsistentNaming
    static class Program
    {
        /// <summary>
        /// Runs before Main, so the resolver is in place before any dependent assembly is first
        /// needed.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(GetAssemblyPath);
        }

        /// <summary>
        /// Copied into each RequestProcessing before it handles a message; stays 0 unless a tenth
        /// launch field parses as an integer.
        /// </summary>
        internal static int _loggingLevel = 0;

        /// <summary>
        /// Holds live RequestProcessing instances, each tagged with the client token it served;
        /// entries leave through ProcessMessage on TokenID "-1" or through RemoveClientToken.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        private static Assembly GetAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks for the requested assembly's simple name plus .dll two levels above the
            // executable's folder; for an executable in C:\a\b\c this is C:\a\Name.dll.
            var path = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + @".dll");
            if (!File.Exists(path))
            {
                // Falls back to three levels up, C:\Name.dll in the same example; returning null
                // when neither file exists leaves the assembly unresolved.
                path = Path.Combine(Directory.GetParent(Directory.GetParent((Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName)).FullName).FullName, new AssemblyName(args.Name).Name + @".dll");
            }

            return File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, "IngenicoNUA platform starting");

            try
            {
                // The whole configuration arrives as a single argument, for example
                // "5000|apiauthkey=k|merchantid=m|countrycode=CAN"; any other argument count ends
                // with exit code -1.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");

                    Environment.ExitCode = -1;
                    return;
                }
                var arguments = args[0].Split('|');
                int listentingport;
                if (arguments.Length >= 2)
                {
                    if (!Int32.TryParse(arguments[0], out listentingport))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");

                        Environment.ExitCode = -1;
                        return;
                    }
                    if (arguments.Length >= 10)
                    {
                        // A tenth field that fails to parse sets the logging level to 0, since
                        // TryParse writes zero on failure.
                        Int32.TryParse(arguments[9], out _loggingLevel);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");

                    Environment.ExitCode = -1;
                    return;
                }

                // Keeps the text after the last '=', so "apiauthkey=a=b" yields "b"; a missing
                // key, where FirstOrDefault returns null, yields an empty string.
                Func<string, string> getValue = delegate (string param)
                {
                    var retVal = string.Empty;
                    if (!string.IsNullOrWhiteSpace(param) && param.Contains('='))
                    {
                        retVal = param.Substring(param.LastIndexOf('=') + 1);
                    }
                    return retVal;
                };
                // Keys match case-insensitively by prefix in any field position, and when a key
                // appears twice the first occurrence wins.
                var apiAuthKey = getValue(arguments.FirstOrDefault(x => x.ToLower().StartsWith("apiauthkey=")));
                var merchantId = getValue(arguments.FirstOrDefault(x => x.ToLower().StartsWith("merchantid=")));
                var gcServer = getValue(arguments.FirstOrDefault(x => x.ToLower().StartsWith("gcserver=")));
                var disableReceiptPrinting = getValue(arguments.FirstOrDefault(x => x.ToLower().StartsWith("disablereceiptprinting=")));
                var countryCode = getValue(arguments.FirstOrDefault(x => x.ToLower().StartsWith("countrycode=")));

                // Receipt printing is disabled only for the value "true" in any letter case;
                // anything else leaves the RequestProcessing setting untouched.
                if (string.Equals(disableReceiptPrinting, "true", StringComparison.InvariantCultureIgnoreCase))
                {
                    RequestProcessing.DisableReceiptPrinting = true;
                }

                // The comparison is case-sensitive: only "CAN" selects CAD, while "can", an empty
                // value or any other code falls to USD.
                switch (countryCode)
                {
                    case "CAN":
                        RequestProcessing.Currency = IngenicoNUATransRequest.CURRENCIES.CAD;
                        break;
                    case "USA":
                    default:
                        RequestProcessing.Currency = IngenicoNUATransRequest.CURRENCIES.USD;
                        break;
                }

                var pMsgServer = new MsgSvr() { PortToListen = listentingport };

                pMsgServer.MessageProcessor += new EventHandler<MsgDataEvent>(MsgListener_MessageProcessor);
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, "IngenicoNUA platform started");

                // The exit code, token cleanup and shutdown log that follow run only once this
                // call returns.
                pMsgServer.Listen4Request(false);
                Environment.ExitCode = 0;

                // Unregister parallel processing contexts
                RemoveClientToken(string.Empty);

                // End of code execution
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, "IngenicoNUA platform shutting down");
            }
            catch (Exception exc)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exc);
                Environment.ExitCode = -1;
            }
        }

        private static void MsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            // Request results go back through e.ResponseValue; LocalLogMsg text is logged at ERROR
            // level, CloseTokenContext disposes that token's processors, and anything else is
            // written as a debug message.
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Request:

                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);

                    break;

                case MsgDataEvent.MsgType.LocalLogMsg:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);

                    break;

                case MsgDataEvent.MsgType.CloseTokenContext:

                    RemoveClientToken(e.ClientToken);

                    break;

                default:

                    PayLLogger.WriteDebugMsg(e.MsgValue);

                    break;
            }
        }

        /// <summary>
        /// An empty token disposes every tracked processor. For a non-empty token only matching
        /// processors are disposed and removed; the others are kept. Errors while disposing are
        /// swallowed.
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
                            for (var index = 0; index < m_oClientTokensInstance.Count; index++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[index]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Walking backwards keeps RemoveAt from shifting entries not yet
                            // checked; with tokens A, B, A the loop removes index 2, then index 0,
                            // leaving B.
                            for (int index = m_oClientTokensInstance.Count - 1; index >= 0; index--)
                            {

                                if (((RequestProcessing)m_oClientTokensInstance[index]).TokenID == tokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[index]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(index);
                                }
                            }
                        } catch { }
                    }
                }
            }
            catch(Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
            }
        }

        /// <summary>
        /// Each call builds a new RequestProcessing tagged with the client token, registers it in
        /// the shared list and returns its reply. The processor stays registered for later cleanup
        /// unless its TokenID reads "-1" after processing.
        /// </summary>
        private static string ProcessMessage(string requestData, string clientTokenID)
        {
            var requestParamObj = new ProcessorRequestParamCrDB();

            requestParamObj.DeSerializeXMLRequest(requestData);

            RequestProcessing requestProcessor = null;
            string retResponse = string.Empty;

            try
            {

                if (requestProcessor == null)
                {
                    requestProcessor = new RequestProcessing
                    {
                        TokenID = clientTokenID,
                    };
                    m_oClientTokensInstance.Add(requestProcessor);
                }

                requestProcessor._loggingLevel = _loggingLevel;
                retResponse = requestProcessor.ProcessMessage(requestData);

                // Disposing here, rather than waiting for CloseTokenContext or shutdown, keeps
                // finished processors out of the shared list.
                if (requestProcessor.TokenID == "-1")  // End of transaction
                {
                    requestProcessor.Dispose();
                    m_oClientTokensInstance.Remove(requestProcessor);
                }

            }
            catch (Exception exc)
            {
                // On any exception the caller gets an empty response, and a processor already
                // added to the list stays there until its token is closed or the host shuts down.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exc);
                return "";
            }
            finally
            {
                requestProcessor = null;
            }
            return retResponse;
        }
    }
    // ReSharper restore all
}
