/*
 * Validates the single '|'-separated launch argument, optionally sets up the terminals, then
 * serves each incoming message with a new RequestProcessing session. Sessions sit in a shared,
 * locked list. They are disposed when their client disconnects, when a session ends with TokenID
 * "-1", or all together once listening ends.
 */
using System;
using System.IO;
using System.Reflection;
using System.Collections;
using ZenbeVia;
using PayLTool;

namespace GlobalCalmevikPATTZSeries
{
    /// <summary>
    /// Started by the service with one '|'-separated argument: [0] port to listen on, [7] who the
    /// terminals prompt for (SetTerminal), [9] log level, [10] terminals "ip:port:authkey:registerid;...".
    /// </summary>
    static class Program
    {
        /// <summary>
        /// Holds the log level from field [9], and each session gets a copy. It stays 0 when that
        /// field is absent, and TryParse also writes 0 when the field is not a number.
        /// </summary>
        internal static int intLogProc = 0;

        /// <summary>
        /// Holds the live sessions; every access locks on the list itself.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

        static Program()
        {
            // Hooked up in the static constructor so the resolver is in place before Main first
            // uses types from the referenced assemblies.
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks for the missing assembly two folders above the executable, then three.
            string appPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // With the executable in \r\a\b\bin, two levels up gives \r\a\Name.dll; the fallback
            // below then tries \r\Name.dll.
            string path = Path.Combine(Directory.GetParent(Directory.GetParent(appPath).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(path))
                path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(appPath).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            // Returning null tells the runtime this handler could not supply the assembly.
            return File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }

        static void Main(string[] args)
        {
            try
            {
                // The catch below logs this exception and sets the exit code to -1.
                if (args.Length != 1)
                    throw new Exception("Invalid launch parameter(1).");

                string[] arrArgs = args[0].Split('|');
                int intLPort;
                // Needs at least two fields and a numeric port in field [0]; otherwise it logs and
                // exits with -1.
                if (arrArgs.Length < 2 || !int.TryParse(arrArgs[0], out intLPort))
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                if (arrArgs.Length >= 10)
                    int.TryParse(arrArgs[9], out intLogProc);

                // Terminals are set up only when field [10] exists, and field [7] is passed as the
                // first argument.
                if (arrArgs.Length >= 11)
                {
                    RequestProcessing objProcessVal = new RequestProcessing();
                    objProcessVal.m_intLogProc = intLogProc;
                    objProcessVal.SetTerminal(arrArgs[7], arrArgs[10]);
                }

                MsgSvr cMsgListener = new MsgSvr();
                cMsgListener.PortToListen = intLPort;
                cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
                cMsgListener.Listen4Request(false);

                // When listening ends, the exit code is set to 0 and the empty token disposes
                // every session still held.
                Environment.ExitCode = 0;
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, ex);
                Environment.ExitCode = -1;
            }
        }

        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Data:
                    // Whatever ProcessMessage returns becomes the reply, including the empty
                    // string it gives on failure.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.Error:
                    PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.ClientDisconnect:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// Disposes the sessions of one client token, or of every token when it is empty.
        /// </summary>
        static void RemoveClientToken(string TokenID)
        {
            lock (m_oClientTokensInstance)
            {
                // Walks backwards so RemoveAt does not shift entries that have not been visited
                // yet.
                for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                {
                    RequestProcessing objProcessVal = (RequestProcessing)m_oClientTokensInstance[i];
                    if (string.IsNullOrEmpty(TokenID) || objProcessVal.TokenID == TokenID)
                    {
                        objProcessVal.Dispose();
                        m_oClientTokensInstance.RemoveAt(i);
                    }
                }
            }
        }

        static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            try
            {
                // Gives each message its own session, tagged with the client token so a disconnect
                // can find it.
                RequestProcessing objProcessVal = new RequestProcessing();
                objProcessVal.TokenID = ClientTokenID;
                objProcessVal.m_intLogProc = intLogProc;
                lock (m_oClientTokensInstance)
                    m_oClientTokensInstance.Add(objProcessVal);

                string strMsgRespRet = objProcessVal.ProcessMessage(MsgReq);

                // A TokenID of "-1" after processing means the session is finished at once.
                if (objProcessVal.TokenID == "-1")
                    RemoveClientToken("-1");
                return strMsgRespRet;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, ex);
                // The session added above stays in the list until its client disconnects or
                // listening ends.
                return "";
            }
        }
    }
}
