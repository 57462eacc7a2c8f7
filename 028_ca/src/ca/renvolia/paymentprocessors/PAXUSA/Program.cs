/*
 * Runs as a command-line payment processor host. It reads one pipe-delimited launch argument,
 * starts a ZenbeVia.MsgSvr on the port it gives, and routes that server's events through
 * cMsgListener_MessageProcessor. Each request message creates a RequestProcessing instance, which
 * is kept in a shared static list until its token ends, its TokenID comes back as "-1", or the
 * process shuts down. Configuration-update events change the static online and manual-entry flags.
 * The static constructor installs an assembly resolver that looks for missing DLLs two and then
 * three folders above the executable.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using PayLTool;
namespace ca.renvolia.paymentprocessors.PAXUSA
{
    static class Program
    {
        #region Declaration

        internal const string __APP_ID = "Renvolia, Inc.";

        /// <summary>
        /// Log level read from the tenth launch field. It is copied into each new RequestProcessing
        /// before that instance handles its message.
        /// </summary>
        internal static int intLogProc = 0;

        internal static bool m_PrintBatchClose = false;
        internal static int m_intServiceRequestNumber = 0;

        /// <summary>
        /// Holds RequestProcessing instances. ProcessMessage adds to it, and RemoveClientToken
        /// disposes and removes from it, either by token or all at once.
        /// </summary>
        private static System.Collections.ArrayList m_oClientTokensInstance = new System.Collections.ArrayList();

        internal static string __IP_ADDRESS = string.Empty;
        internal static int __IP_PORT = 0;

        internal static bool _isOnline = true;
        internal static bool _manualTransaction = false;
        internal static string _manualTransactionForRegisister = string.Empty;
        /// <summary>
        /// Set in Main from the promptfortip= launch field. It falls back to false when that field
        /// is missing or not a valid boolean.
        /// </summary>
        internal static bool _promptForTip;
        internal static string _protocolType = string.Empty;

        /// <summary>
        /// Computed by a static field initializer, so the executable's folder must already be deep
        /// enough for GetSignatureCapturePath when the type first loads.
        /// </summary>
        internal static string _signatureCapturePath = GetSignatureCapturePath();

        internal static bool _AllowCredit = true;
        internal static bool _AllowDebit = true;
        internal static bool _PromptForTip = true;

        static Program()
        {
            // Registered in the static constructor so the resolver is in place before Main runs
            // and before any PayLTool or ZenbeVia type needs loading.
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }
        #endregion

        static void Main(string[] args)
        {
            try
            {
                // The whole configuration arrives as a single pipe-delimited string. Any other
                // argument count logs an error and exits with -1.
                if (args.Length != 1)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Startup Params: " + args[0]);

                // For example "5000|a|b" gives three fields, and field 0 must be the port. A bare
                // "5000" has one field, so it fails the check below with "Invalid launch
                // parameter(2)".
                string[] parsedLaunchParams = args[0].Split(new[] { '|' });

                int iPort;

                if (parsedLaunchParams.Length >= 2)
                {
                    if (!int.TryParse(parsedLaunchParams[0], out iPort))
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (parsedLaunchParams.Length >= 10)
                    {
                        // A failed parse sets intLogProc to 0, because int.TryParse writes 0 to
                        // its out argument on failure.
                        int.TryParse(parsedLaunchParams[9], out intLogProc);
                    }
                }
                else
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                // Returns the text after the first '=', so "allowcredit=a=b" yields "a=b". A blank
                // field, or one with no '=', yields an empty string.
                Func<string, string> valueExtractionFromParam =
                    param =>
                        !string.IsNullOrWhiteSpace(param) && param.Contains('=')
                            ? param.Substring(param.IndexOf('=') + 1)
                            : string.Empty;

                // Keys match in any case and at any field position, and the first matching field
                // wins. A missing key passes null, which the extractor turns into an empty string.
                string allowCredit = valueExtractionFromParam(parsedLaunchParams.FirstOrDefault(x => x.ToLower().StartsWith("allowcredit=")));
                string allowDebit = valueExtractionFromParam(parsedLaunchParams.FirstOrDefault(x => x.ToLower().StartsWith("allowdebit=")));
                string promptForTip = valueExtractionFromParam(parsedLaunchParams.FirstOrDefault(x => x.ToLower().StartsWith("promptfortip=")));

                // Already defaulted to 'true' in statics.
                if (!bool.TryParse(allowCredit, out _AllowCredit))
                {
                    // The reset is needed because bool.TryParse sets the out value to false on
                    // failure. Without it, a missing or invalid value such as "yes" would turn
                    // credit off.
                    _AllowCredit = true;
                }

                if (!bool.TryParse(allowDebit, out _AllowDebit))
                {
                    _AllowDebit = true;
                }

                // Unlike credit and debit, the tip prompt defaults to false when its value is
                // missing or invalid.
                if (!bool.TryParse(promptForTip, out _promptForTip))
                {
                    _promptForTip = false;
                }

                ZenbeVia.MsgSvr _MsgSvr = new ZenbeVia.MsgSvr { PortToListen = iPort };
                // The handler is attached before listening starts, so the first message already
                // has somewhere to go.
                _MsgSvr.MessageProcessor += new EventHandler<ZenbeVia.MsgDataEvent>(cMsgListener_MessageProcessor);
                _MsgSvr.Listen4Request(false);

                Environment.ExitCode = 0;


                // Reached once Listen4Request returns. An empty token makes RemoveClientToken
                // dispose and clear every instance still in the list.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                // Any unexpected startup or listening exception is logged, and the process exits
                // with -1.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Request events are the only ones that set a response, which comes from ProcessMessage.
        /// FIN events dispose the instances for the sender's token. Status text goes to the file
        /// log, and any other event type goes to the debug log.
        /// </summary>
        private static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case ZenbeVia.MsgDataEvent.MsgType.Request:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.Status:
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, e.MsgValue);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.FIN:
                    RemoveClientToken(e.ClientToken);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.ConfigurationUpdate:
                    ProcessConfigurationUpdate(e.MsgValue);
                    break;
                default:
                    PayLTool.PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }


        /// <summary>
        /// Returns true at once when the folder already exists, without hiding it or testing a
        /// write. Otherwise it creates the folder, tries to hide it, and proves write access by
        /// writing and deleting a small file.
        /// </summary>
        internal static bool ConfigureSignatureCapture()
        {
            try
            {
                if (Directory.Exists(_signatureCapturePath))
                    return true;

                Directory.CreateDirectory(_signatureCapturePath);

                // CreateDirectory can return without error yet leave no folder, so existence is
                // checked again before the folder is used.
                if (!Directory.Exists(_signatureCapturePath))
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "PAXUSA.ConfigureSignatureCapture: Unable to create Signature Capture path " + _signatureCapturePath);
                    return false;
                }

                // We don't really care about whether or not the directory gets hidden at this point. If we can create an xml file, we're good.
                try
                {
                    DirectoryInfo SignatureCaptureDirectory = new DirectoryInfo(_signatureCapturePath);
                    SignatureCaptureDirectory.Attributes = SignatureCaptureDirectory.Attributes | FileAttributes.Hidden;
                }
                catch (Exception ex)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "PAXUSA.ConfigureSignatureCapture: Exception thrown setting Signature Capture path to hidden " + _signatureCapturePath + "\r\n" + ex.ToString());
                }

                try
                {
                    // The file's content does not matter. Success means only that a file could be
                    // written to and deleted from the folder.
                    string TestSignatureFileFull = Path.Combine(_signatureCapturePath, "sigTest.bin");

                    Guid sigTestGuid = new Guid();

                    File.WriteAllText(TestSignatureFileFull, sigTestGuid.ToString());
                    Thread.Sleep(100);
                    File.Delete(TestSignatureFileFull);

                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.DEBUG, "PAXUSA.ConfigureSignatureCapture: Signature Capture successfully configured " + _signatureCapturePath);

                    return true;
                }
                catch (Exception ex)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "PAXUSA.ConfigureSignatureCapture: Exception thrown testing Signature capture write permissions \r\n" + ex.ToString());

                    return false;
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "PAXUSA.ConfigureSignatureCapture: Exception thrown creating Signature Capture path " + _signatureCapturePath + "\r\n" + ex.ToString());
            }

            // Reached only when the outer catch handles an error from the existence check or from
            // creating the folder.
            return false;
        }

        private static string GetSignatureCapturePath()
        {
            // Splits the executable's folder on backslashes, drops the last three segments and
            // appends Temp\SigCapture. For example, C:\A\B\C\D\E becomes C:\A\B\Temp\SigCapture.
            // The folder needs at least three segments to drop, or RemoveAt throws. This runs from
            // a static field initializer, so that exception would surface as a type initialization
            // failure.
            // "/" is split on too, and the path is joined with the system's separator (Linux keeps its leading "/").
            string exeFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            List<string> SCCPath = exeFolder.Split(new string[] { "\\", "/" }, StringSplitOptions.RemoveEmptyEntries).ToList();

            for (int i = 1; i <= 3; i++)
                SCCPath.RemoveAt(SCCPath.Count - 1);

            SCCPath.Add("Temp");
            SCCPath.Add("SigCapture");

            return (exeFolder.StartsWith("/") ? "/" : string.Empty) + string.Join(Path.DirectorySeparatorChar.ToString(), SCCPath);
        }

        /// <summary>
        /// A null or empty TokenID disposes every instance and clears the list. Any other value
        /// disposes and removes each instance whose TokenID matches, including duplicates.
        /// Exceptions inside both loops are swallowed without logging.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (String.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            // A forward loop is fine here because nothing is removed until Clear.
                            // If a Dispose throws, Clear is skipped and the remaining entries stay
                            // in the list.
                            for (int intCount = 0; intCount < m_oClientTokensInstance.Count; intCount++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[intCount]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                        return;
                    }


                    try
                    {
                        // The loop walks backwards so that RemoveAt only shifts entries already
                        // visited, and no match is skipped.
                        for (int intCount = m_oClientTokensInstance.Count - 1; intCount >= 0; intCount--)
                        {
                            if (((RequestProcessing)m_oClientTokensInstance[intCount]).TokenID == TokenID)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[intCount]).Dispose();
                                m_oClientTokensInstance.RemoveAt(intCount);
                            }
                        }
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }

        /// <summary>
        /// For an executable in C:\A\B\C\D, this first tries C:\A\B\X.dll and then C:\A\X.dll,
        /// where X is the requested simple name without version or culture. If neither file exists
        /// it returns null, and the load fails as it normally would.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string foundPath = Path.Combine(
                Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName,
                new AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(foundPath))
            {
                foundPath = Path.Combine(
                    Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName,
                    new AssemblyName(args.Name).Name + ".dll");
            }

            return !File.Exists(foundPath) ? null : Assembly.LoadFrom(foundPath);
        }

        /// <summary>
        /// Each call creates a fresh RequestProcessing tagged with the caller's token, adds it to
        /// the shared list, and returns its response.
        /// </summary>
        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ZenbeVia.ProcessorRequestParamCrDB ClientInputData = new ZenbeVia.ProcessorRequestParamCrDB();
            ClientInputData.DeSerializeXMLRequest(MsgReq);

            RequestProcessing ClientTokenInstance = null;
            string MsgRes = string.Empty;

            try
            {
                if (ClientTokenInstance == null)
                {
                    ClientTokenInstance = new RequestProcessing();
                    ClientTokenInstance.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(ClientTokenInstance);
                }
                ClientTokenInstance.m_intLogProc = intLogProc;
                MsgRes = ClientTokenInstance.ProcessMessage(MsgReq);

                // An instance that reports TokenID "-1" after processing is disposed and removed
                // at once. Others stay in the list until a FIN for their token arrives or the
                // process shuts down.
                if (ClientTokenInstance.TokenID == "-1")
                {
                    ClientTokenInstance.Dispose();
                    m_oClientTokensInstance.Remove(ClientTokenInstance);
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex);
                // On an exception the caller receives an empty response, and the instance added
                // above stays in the list.
                return "";
            }
            ClientTokenInstance = null;
            return MsgRes;
        }

        /// <summary>
        /// Only the settings whose Has... flag is set are changed, and the rest keep their current
        /// values. If parsing the XML throws, the error is logged and no flag changes.
        /// </summary>
        static void ProcessConfigurationUpdate(string configurationXml)
        {
            try
            {
                ZenbeVia.ProcessorRuntimeConfigurationUpdate configurationUpdate = new ZenbeVia.ProcessorRuntimeConfigurationUpdate(configurationXml);

                if (configurationUpdate.HasUseOfflineUpdate)
                    _isOnline = !configurationUpdate.UseOfflineMode;

                if (configurationUpdate.HasUseManualCardEntryModeUpdate)
                    _manualTransaction = configurationUpdate.UseManualCardEntryMode;

                if (configurationUpdate.HasManualEntryModeForRegisterIdUpdate)
                    _manualTransactionForRegisister = configurationUpdate.ManualCardEntryModeForRegisterId;
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex);
            }
        }

    }
}
