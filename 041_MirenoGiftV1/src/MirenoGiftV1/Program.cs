/*
 * Runs as a command-line process that reads one pipe-delimited argument into a listen port and
 * host settings, starts a message server on that port, and answers each incoming message through
 * RequestProcessing. The static constructor hooks assembly resolution so that missing DLLs are
 * loaded from the directory two levels above the executable's folder. Main writes the static host
 * fields before listening starts, and every ProcessMessage call reads them. The exit code is 0
 * once Listen4Request returns, and -1 on bad arguments or any exception.
 */
using System;
using System.IO;
using System.Reflection;

namespace MirenoGiftV1 {
    static class Program {
        private static string HostIP = "";

        private static string Host2ndIP = "";

        private static int HostPort = 0;

        private static string CardConversionLeadingNo = "";

        static Program() {
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args) {
            string[] path = new string[] { Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) };
            // GetParent is applied twice, so an exe in A\B\C looks for its DLLs in A.
            DirectoryInfo parentDir = Directory.GetParent(Directory.GetParent(Path.Combine(path)).FullName);
            string dllName = new AssemblyName(args.Name).Name + ".dll";
            string pmtdllName = Path.Combine(parentDir.FullName, dllName);

            //파일없을 경우 NULL반환
            if (!File.Exists(pmtdllName))
                return null;

            //Dll을 로드하여 반환
            return Assembly.LoadFrom(pmtdllName);
        }

        private static void Main(string[] args) {
            try {
                //처리할 요청 메시지
                if(args.Length != 1) {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid launch parameter(1)");
                    Environment.ExitCode = -1;
                    return;
                }

                // For "5000|h|9000|h2|12" the fields are local port 5000, HostIP "h", HostPort
                // 9000, Host2ndIP "h2" and CardConversionLeadingNo "12". Fields four and five are
                // optional.
                string[] arrtParams = args[0].Split('|');
                int lPort;
                if(arrtParams.Length >= 3) {
                    if(false == int.TryParse(arrtParams[0], out lPort)) {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    HostIP = arrtParams[1];
                    // A non-numeric host port makes int.Parse throw, and the outer catch turns
                    // that into exit code -1.
                    HostPort = int.Parse(arrtParams[2]);
                    if(arrtParams.Length > 3)
                        Host2ndIP = arrtParams[3];
                    if(arrtParams.Length > 4)
                        CardConversionLeadingNo = arrtParams[4];
                }
                else {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                ZenbeVia.MsgSvr msgSvr = new ZenbeVia.MsgSvr();
                msgSvr.PortToListen = lPort;
                // The handler must be attached before Listen4Request, or early messages would get
                // no response.
                msgSvr.MessageProcessor += new EventHandler<ZenbeVia.MsgDataEvent>(cMsgListener_MessageProcessor);
                msgSvr.Listen4Request(false);

                Environment.ExitCode = 0; //정상종료
            }
            catch(Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                Environment.ExitCode = -1;
            }
        }

        private static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e) {
            // Only Message events set ResponseValue. Error events are logged as errors and any
            // other type as a debug message.
            switch(e.EventType) {
                default:
                    PayLTool.PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;

                case ZenbeVia.MsgDataEvent.MsgType.Error:
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, e.MsgValue);
                    break;

                case ZenbeVia.MsgDataEvent.MsgType.Message:
                    e.ResponseValue = ProcessMessage(e.MsgValue);
                    break;
            }
        }

        private static string ProcessMessage(string MsgReq) {
            // A new RequestProcessing is built for each message from the settings that Main
            // parsed.
            RequestProcessing cRequestProcessing = new RequestProcessing(HostIP, HostPort, Host2ndIP, CardConversionLeadingNo);

            try {
                return cRequestProcessing.ProcessMessage(MsgReq);
            }
            catch(Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                // Any failure is logged and answered with an empty string, so the exception never
                // reaches the message server.
                return "";
            }
            finally {
                cRequestProcessing = null;
            }
        }
    }
}
