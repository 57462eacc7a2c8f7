/*
 * Runs as a console host that reads one pipe-separated launch argument, listens for messages on
 * the given port and hands each command to a new RequestProcessing instance. A static constructor
 * first hooks assembly resolution so that dependent DLLs can load from folders above the
 * executable. Server events are routed by type: commands get a reply, log events are written to
 * file, and an end event disposes the instances held for that client token. Instances are kept in
 * a shared list so they can be disposed per client, or all together once listening returns.
 */
namespace GlobalUPA
{
    using ZenbeVia;
    using PayLTool;
    using System;
    using System.Collections;
    using System.IO;
    using System.Linq;
    using System.Reflection;

    static class Program
    {
        internal static int intLogProc = 0;
        internal static int intTransType = 0;
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        static Program()
        {
            // A static constructor runs before Main, so this handler is in place before Main first
            // needs types from assemblies outside the executable's folder.
            System.AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // The first probe is two folders above the executable's directory. With the exe in
            // /apps/pay/lib/bin, a request for Foo looks for /apps/pay/Foo.dll.
            string path = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(path))
            {
                // The fallback probe goes one folder higher, which is /apps/Foo.dll in the same
                // example; if that is also absent, null lets the runtime report its normal load
                // failure.
                path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }
            if (!File.Exists(path))
                return null;
            return Assembly.LoadFrom(path);
        }

        static void Main(string[] args)
        {
            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }
                // The port comes first, followed by named fields. For example,
                // "5000|allowCredit=true|allowDebit=false" gives port 5000 and two flags. At least
                // two fields are required, although only the port is read by position.
                var listParam = args[0].Split('|');
                int iPort;
                string sParam;
                bool isAllowCredit = false;
                bool isAllowDebit = false;

                if (listParam.Length >= 2)
                {
                    if (!int.TryParse(listParam[0], out iPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }
                    // The tenth field (index 9) is copied into every RequestProcessing as
                    // m_intLogProc. If it isn't an integer, TryParse leaves intLogProc at 0.
                    if (listParam.Length >= 10)
                        int.TryParse(listParam[9], out intLogProc);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                var paramParser = new Func<string, string>((param) =>
                {
                    // Returns the text after the first '='. It returns empty when the field is
                    // missing (FirstOrDefault gave null), is blank, or has no '='.
                    return !string.IsNullOrWhiteSpace(param) && param.Contains('=') ? param.Substring(param.IndexOf('=') + 1) : string.Empty;
                });

                // The field is lowered before matching, so AllowCredit= and allowcredit= both
                // match. Convert.ToBoolean accepts true or false in any case and throws
                // FormatException for anything else, which reaches the catch below and sets exit
                // code -1.
                sParam = paramParser(listParam.FirstOrDefault(x => x.ToLower().StartsWith("allowcredit=")));
                if (!string.IsNullOrEmpty(sParam) && !string.IsNullOrWhiteSpace(sParam))
                    isAllowCredit = Convert.ToBoolean(sParam);

                sParam = paramParser(listParam.FirstOrDefault(x => x.ToLower().StartsWith("allowdebit=")));
                if (!string.IsNullOrEmpty(sParam) && !string.IsNullOrWhiteSpace(sParam))
                    isAllowDebit = Convert.ToBoolean(sParam);

                // Credit only gives 2 and debit only gives 1; both flags, or neither, leave the
                // type at 0.
                if (isAllowCredit && !isAllowDebit)
                    intTransType = 2;
                if (!isAllowCredit && isAllowDebit)
                    intTransType = 1;


                MsgSvr svr = new MsgSvr();
                svr.PortToListen = iPort;
                svr.MessageProcessor += cMsgListener_MessageProcessor;
                svr.Listen4Request(false);
                Environment.ExitCode = 0;
                // An empty token makes RemoveClientToken dispose and clear every RequestProcessing
                // still in the list after the listen call has returned.
                RemoveClientToken(String.Empty);                
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                Environment.ExitCode = -1;
            }
        }

        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.CMD:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.LOG:
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.END:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// Any exception in the loops is swallowed. Once a token is given, only its matching
        /// entries are disposed and removed.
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
                            for (int iCtr = 0; iCtr < m_oClientTokensInstance.Count; iCtr++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[iCtr]).Dispose();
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
                            // The loop walks backwards so that RemoveAt doesn't shift entries not
                            // yet checked. Several entries can share one token, and every match is
                            // removed.
                            for (int iCtr = m_oClientTokensInstance.Count - 1; iCtr >= 0; iCtr--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[iCtr]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[iCtr]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(iCtr);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB requestparam = new ProcessorRequestParamCrDB();
            requestparam.DeSerializeXMLRequest(MsgReq);
            RequestProcessing roboReq = null;
            string res = string.Empty;

            try
            {
                // roboReq was just set to null, so every message gets a new instance tagged with
                // the caller's token. Adding it to the list lets an END event or shutdown dispose
                // it later.
                if (roboReq == null)
                {
                    roboReq = new RequestProcessing();
                    roboReq.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(roboReq);
                }
                // Launch settings are copied in on each call because each message gets a fresh
                // instance.
                roboReq.m_intLogProc = intLogProc;
                roboReq.m_intTransType = intTransType;
                res = roboReq.ProcessMessage(MsgReq);
                // A TokenID of -1 after processing makes this method dispose the instance and drop
                // it from the list at once, rather than waiting for an END event.
                if (roboReq.TokenID == "-1")
                {
                    roboReq.Dispose();
                    m_oClientTokensInstance.Remove(roboReq);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                // On an exception the reply is an empty string, and the handler stores it as the
                // response value.
                return "";
            }
            finally
            {
                roboReq = null;
            }
            return res;
        }

    }
}
