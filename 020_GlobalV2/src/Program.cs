/*
 * Runs a terminal message server on a TCP port taken from a single pipe-delimited launch argument,
 * which also carries a logging level and credit/debit flags that are stored in static fields. Each
 * event raised by MsgSvr goes through cMsgListener_MessageProcessor. A request that needs a
 * response goes to ProcessMessage, which builds a RequestProcessing object, records it in the
 * shared m_oClientTokensInstance list and returns its serialized result. Entries leave that list
 * when their client disconnects, when processing sets their TokenID to "-1", or all at once after
 * Listen4Request returns. The static constructor hooks assembly resolution so that dependent DLLs
 * are loaded from folders above the executable.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using PayLTool;
using ZenbeVia;

namespace GlobalV2
{
    static class Program
    {
        /// <summary>
        /// Logging level read from the tenth launch field. It stays 0 when that field is missing or
        /// is not a number, because TryParse writes 0 on failure. Each request copies it into its
        /// RequestProcessing.
        /// </summary>
        internal static int intLogProc = 0;
        /// <summary>
        /// Default transaction type used when a request has no CR/DB card type: 2 for credit-only,
        /// 1 for debit-only, and 0 otherwise.
        /// </summary>
        internal static int intTransType = 0;
        //--Client tocken arraylist--
        //--Used to handle multiple clients and you can limit 
        //--the number of connections 
        static ArrayList m_oClientTokensInstance = new ArrayList();
        
        /// <summary>
        /// Registers the resolver before Main runs, so references that the runtime cannot find next
        /// to the executable can still be located when they are first needed.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }
        /// <summary>
        /// Looks only for "&lt;simple name&gt;.dll" in two fixed places. Returning null lets the
        /// runtime report its normal load failure.
        /// </summary>
        private static System.Reflection.Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            var dllName = new System.Reflection.AssemblyName(args.Name).Name + ".dll";
            // Two levels above the executable's folder. For example, an executable in root\a\b\c
            // looks for root\a\X.dll first, and then for root\X.dll in the fallback below.
            var assemblyPath = System.IO.Path.Combine(System.IO.Directory.GetParent(
            System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName, dllName);

            if (System.IO.File.Exists(assemblyPath) == false)
            {
                //look one folder higher if the assembly wasn't found
                assemblyPath = System.IO.Path.Combine(System.IO.Directory.GetParent(
                    System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, dllName);
            }
            // Neither location has the file, so no assembly is supplied.
            if (System.IO.File.Exists(assemblyPath) == false)
            {
                return null;
            }

            return System.Reflection.Assembly.LoadFrom(assemblyPath);
        }

        /// <summary>
        /// The exit code is -1 on any rejected argument or unhandled exception, and 0 once the
        /// listener returns normally.
        /// </summary>
        static void Main(string[] args)
        {
            //MsgSvr is integration between c# code and new-gen payment terminals. Launches a TCP socket.
            //args string would be something like "9747|allowcredit=true|allowdebit=false|forcesoftreset=false"
            //port#|allowcredit|allowdebit|forcesoftreset|hardwareversion|hardwarecomm|softwareversion|softwarecomm
            try
            {
                // Everything must arrive as one argument. Several separate arguments, or none, are
                // rejected.
                if (args.Length == 1)
                {
                    //For testing: "8080|allowcredit=true|allowdebit=false"
                    //For testing: "8080|/a|/b"
                    string[] parameters = args[0].Split('|');

                    int localPort;
                    // At least a port and one more field are required. For example,
                    // "8080|allowcredit=true|allowdebit=false" gives port 8080.
                    if (parameters.Length >= 2)
                    {
                        if (Int32.TryParse(parameters[0], out localPort) == false)
                        {
                            PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, "Invalid local port value");
                            Environment.ExitCode = -1;
                            return;
                        }
                        // Fields are positional here. A logging value appears only when ten or
                        // more fields are present.
                        if (parameters.Length >= 10)
                        {
                            //10th entry is logging.
                            Int32.TryParse(parameters[9], out intLogProc);
                        }
                    }
                    else
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, "Invalid launch parameter(2)");
                        Environment.ExitCode = -1;
                        return;
                    }

                    //grab "allowDebit" and "allowCredit" variables from host check string
                    Func<string, string> getValue = (param) => { return (!string.IsNullOrWhiteSpace(param) && param.Contains('=')) ? (param.Substring(param.IndexOf('=') + 1)) : string.Empty; };
                    // The key match is case-insensitive because of ToLower, and getValue keeps
                    // everything after the first '='. A missing key yields null from
                    // FirstOrDefault, and getValue turns that into an empty string.
                    string vTmp = getValue(parameters.FirstOrDefault(x => x.ToLower().StartsWith("allowcredit=")));
                    bool allowCredit = false;
                    // A blank or missing value leaves the flag false. Any text other than
                    // true/false makes Convert.ToBoolean throw, which the outer catch turns into
                    // exit code -1.
                    if (!String.IsNullOrEmpty(vTmp) & !String.IsNullOrWhiteSpace(vTmp))
                    {
                        allowCredit = Convert.ToBoolean(vTmp);
                    }

                    vTmp = getValue(parameters.FirstOrDefault(x => x.ToLower().StartsWith("allowdebit=")));
                    bool allowDebit = false;
                    if (!String.IsNullOrEmpty(vTmp) & !String.IsNullOrWhiteSpace(vTmp))
                    {
                        allowDebit = Convert.ToBoolean(vTmp);
                    }

                    //transaction type to be attached to transacton by gateway
                    if (allowCredit == true & allowDebit == false) {intTransType = 2;}; //credit
                    // With the credit-only line just above, this gives 2 for credit only and 1 for
                    // debit only. Both true or both false leave intTransType at 0.
                    if (allowCredit == false & allowDebit == true) { intTransType = 1; }; //debit

                    // The message handler must be attached before listening starts, or no requests
                    // would be answered.
                    MsgSvr cMsgListener = new MsgSvr() { PortToListen = localPort };
                    cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
                    cMsgListener.Listen4Request(false);

                    // Reached only after Listen4Request returns. The empty token then makes
                    // RemoveClientToken dispose and clear every remaining entry.
                    Environment.ExitCode = 0;
     
                    //Remove the fixed token from collection(we ensure there will be one token)
                    RemoveClientToken(string.Empty);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, ex);
                Environment.ExitCode = -1;
            }
        }

        //event from the message listener
        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            // Acknowledgements are logged, and any event type not listed is written as a debug
            // message.
            switch (e.EventType)
            { 
                case (MsgDataEvent.MsgType.GetResponse):
                    // The listener sends back whatever is placed in ResponseValue. ProcessMessage
                    // returns "" on a caught error.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                
                case (MsgDataEvent.MsgType.Acknowledgement):
                    PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, e.MsgValue);
                    break;

                case (MsgDataEvent.MsgType.Disconnected):
                    // Releases the terminal connection held for this client.
                    RemoveClientToken(e.ClientToken);
                    break;
  
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        //--Remove the client tocken from collection on disconnect or on any error from tcp communication
        static void RemoveClientToken(string TokenID)
        {
            try
            {
                // An empty list does nothing.
                if (m_oClientTokensInstance.Count > 0)
                {
                    // A null or empty token means "all": every entry is disposed and then the list
                    // is cleared. The inner catch stops at the first failure and skips Clear.
                    if (string.IsNullOrEmpty(TokenID) == true)
                    {
                        try
                        {
                            for (int y = 0; y < m_oClientTokensInstance.Count; y++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[y]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Walks backwards so that RemoveAt does not shift entries still to be
                            // visited. Every entry with a matching token is removed, so duplicate
                            // tokens are all cleaned up.
                            for (int x = m_oClientTokensInstance.Count - 1; x >= 0; x--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[x]).TokenID == TokenID)
                                {
                                    //--Dispose the RequestProcessing Instance (destroy class handle)
                                    ((RequestProcessing)m_oClientTokensInstance[x]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(x);
                                }
                            }
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, ex.Message);
            }
        }

        //receives the message from the remote client and 
        //returns the response to the tcp class 
        //which will send this response to the remote client
        static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB xReqData;
            xReqData = new ProcessorRequestParamCrDB();
            // Parsed here only to read CardType. RequestProcessing parses the same XML again. This
            // call is outside the try, so a failure here reaches the caller.
            xReqData.DeSerializeXMLRequest(MsgReq);
            RequestProcessing oReqProcess = null;
            string result = string.Empty;
            try
            {
                if (oReqProcess == null)
                {
                    // A new processor is created and listed for every request, so one client token
                    // can own several entries until it disconnects.
                    oReqProcess = new RequestProcessing { TokenID = ClientTokenID };
                    m_oClientTokensInstance.Add(oReqProcess);
                }

                //set the process control
                oReqProcess.m_intLogProc = Program.intLogProc;
                // The request's card type overrides the launch default: "CR" gives 2 and "DB"
                // gives 1, in any letter case.
                if (xReqData.CardType.ToUpper() == "CR")
                {
                    oReqProcess.m_intTransType = 2;
                }
                else if (xReqData.CardType.ToUpper() == "DB")
                {
                    oReqProcess.m_intTransType = 1;
                }
                else
                {
                    oReqProcess.m_intTransType = Program.intTransType;
                }

                result = oReqProcess.ProcessMessage(MsgReq);

                // A token set to "-1" during processing means that this processor is disposed and
                // delisted at once instead of waiting for a disconnect.
                if (oReqProcess.TokenID == "-1")
                {
                    oReqProcess.Dispose();
                    m_oClientTokensInstance.Remove(oReqProcess);
                }  
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ActivityLog, ex);
                // Any failure is logged and answered with an empty string.
                return "";
            }
            finally
            {
                oReqProcess = null;
            }
            return result;
        }
    }
}
