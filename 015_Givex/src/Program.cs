/*
 * Runs a local message listener that relays requests to a remote host. Main splits its single
 * pipe-delimited argument into local port, host IP and host port, stores the host pair in static
 * fields, then attaches a handler and starts listening on the local port. Each REQUEST message
 * goes to ProcessMessage, which builds a RequestProcessing for the stored host and returns its
 * serialized reply as the response. A static constructor adds an assembly resolver that looks for
 * missing DLLs two folders above the executable. Launch failures set the exit code to -1.
 */
using System;
using System.IO;
using System.Reflection;

using PayLTool;

namespace Givex
{
    class Program
    {
        static string HostIP = "";
        static int HostPort = 0;

        /// <summary>
        /// The resolver is only consulted when normal assembly probing fails to find a referenced
        /// assembly.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve +=
              new ResolveEventHandler(ResolveAssemblyPath);

        }

        static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string fPath;
            string libPath;
            DirectoryInfo dirInfo;

            fPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // Example: if the executable sits in C:\app\bin\Debug\x86, fPath is that folder and
            // dirInfo becomes C:\app\bin, so PayLTool is looked up as C:\app\bin\PayLTool.dll.
            dirInfo = Directory.GetParent(Directory.GetParent(fPath).FullName); //go to bin folder
            libPath = Path.Combine(dirInfo.FullName, new
              AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(libPath))
            {
                // Returning null lets the load fail as it would without the handler.
                return null;
            }

            return Assembly.LoadFrom(libPath);
        }


        /// <summary>
        /// Main
        /// </summary>
        /// <param name="args"></param> Only one parameter is passed from POSmate engine
        /// 			   local port | Host IP |Host port
        static void Main(string[] args)
        {
            const string PARAM_SEPARATOR = "|";

            ZenbeVia.MsgSvr cMsgListener;

            int intPort;
            string[] arrPara;

            try
            {
                // The whole configuration must arrive as one string; zero or several arguments
                // exit with -1.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1)");
                    Environment.ExitCode = -1;  //Pass error code to OS

                    return;
                }
                else
                {
                    // Example: "6001|host|50019" gives ["6001","host","50019"]; fields past the
                    // third are ignored.
                    arrPara = args[0].Split(PARAM_SEPARATOR.ToCharArray());

                    if (arrPara.Length >= 3)
                    {
                        if (!int.TryParse(arrPara[0], out intPort))
                        {
                            PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");
                            Environment.ExitCode = -1;  //Pass error code to OS

                            return;
                        }
                        HostIP = arrPara[1];
                        // Unlike the local port, a non-numeric host port throws here and reaches
                        // the outer catch, which also sets -1.
                        HostPort = int.Parse(arrPara[2]);

                    }
                    else
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                        Environment.ExitCode = -1;  //Pass error code to OS

                        return;
                    }

                    cMsgListener = new ZenbeVia.MsgSvr { PortToListen = intPort };
                    cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
                    cMsgListener.Listen4Request(false);
                    // Zero is set only if Listen4Request returns without throwing.
                    Environment.ExitCode = 0;
                }

            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                Environment.ExitCode = -1;
            }
            return;
        }


        #region "Private Methods"

        /// <summary>
        /// Handle the message from POSmate engine
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            // Only REQUEST messages produce a response; READ text is logged at error level, and
            // any other type only as a debug message.
            switch (e.EventType)
            {
                case ZenbeVia.MsgDataEvent.MsgType.READ:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.REQUEST:
                    e.ResponseValue = ProcessMessage(e.MsgValue);           // call function to process request data
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// Handle the message, call TransProcessing to process the transaction
        /// </summary>
        /// <param name="MsgReq"></param> From POSMate Switch, delimited with "|"
        /// <returns></returns>To POSMate Switch 
        static String ProcessMessage(String MsgReq)
        {
            // A new instance per message keeps one request's parsed fields and response values
            // from carrying into the next.
            RequestProcessing cTransProc;

            //Parse and get the setting

            cTransProc = new RequestProcessing(HostIP, HostPort);

            //Dispatch to function to handle
            try
            {
                return cTransProc.ProcessMessage(MsgReq);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                // An empty string becomes the reply when an exception escapes RequestProcessing,
                // for example one raised while serializing its response.
                return "";
            }
            finally
            {
                cTransProc = null;
            }

        }

        #endregion
    }
}
