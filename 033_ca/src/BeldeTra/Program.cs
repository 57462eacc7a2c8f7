/*
 * Hosts the pay service as a Windows service and keeps one shared WCF channel to the gateway's
 * PayLinq endpoint. Main writes a boxed start-up header to the log and hooks the two process-wide
 * exception handlers. It then builds the channel factory for a fixed HTTP endpoint, creates the
 * first channel and blocks in ServiceBase.Run. Other code reaches the gateway through WebServices,
 * which calls OpenSvrChannel on every read, so a closed or faulted channel is reopened or rebuilt
 * before it is handed out. Main must replace the factory before CreateSvrChannel runs, because
 * channels are made from whatever factory m_objCFactory holds at that moment.
 */
using BeldeTra.Properties;
using PayLTool;
using System;
using System.Configuration.Install;
using System.Linq;
using System.Net;
using System.Reflection;
using System.ServiceModel;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using ca.renvolia.webservices.contracts;

namespace BeldeTra
{
    internal static class Program
    {
        /// <summary>
        /// The one channel shared by all callers. CreateSvrChannel replaces it, and OpenSvrChannel
        /// may replace it again after a disposal or a fault, so callers should read WebServices
        /// rather than keep an old reference.
        /// </summary>
        private static IPayLinqChannel _webServices;

        internal static IPayLinqChannel WebServices
        {
            get
            {
                // Every read goes through OpenSvrChannel, so a channel that is already open costs
                // an IsAlive round trip to the gateway before it is returned.
                return GetWebServices();
            }
        }

        /// <summary> 
        /// Main entry point for the pay service application.
        /// </summary>
        private static void Main()
        {
            // Header below...
            PayLLogger.WriteLogHeaders(string.Empty.PadRight(80, '#') + "\r\n" +
            string.Format("#   SERVICE STARTING AT {0}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")).PadRight(79, ' ') + "#\r\n" +
            string.Format("#   SOFTWARE VERSION    {0}", Assembly.GetExecutingAssembly().GetName().Version).PadRight(79, ' ') + "#\r\n" +
            string.Format("#   COMPUTER NAME       {0}", Environment.MachineName).PadRight(79, ' ') + "#\r\n" +
            string.Format("#   IP ADDRESS(ES)      {0}", string.Join(", ", Dns.GetHostEntry(Dns.GetHostName()).AddressList.Where(o => o.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork && !o.ToString().StartsWith("169")))).PadRight(79, ' ') + "#\r\n" +
            string.Empty.PadRight(80, '#'));

            // The handlers are hooked before the channel is built and before the service runs, so
            // failures from this point on reach the log file.
            Application.ThreadException += Application_ThreadException;
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;

            EndpointAddress endPoint = null;

            //Set for gateway
            var binding = new BasicHttpBinding();
            // 64 * 1024 * 1024 = 67,108,864 bytes is the largest reply this binding accepts; a
            // larger message fails on receive.
            binding.MaxReceivedMessageSize = 64 * 1024 * 1024;
            string address = "gateway.example";
            int port = 3333;
            endPoint = new EndpointAddress("http://" + address + ":" + port.ToString() + "/Gateway/PayLinq.svc/UpdDwnLoad");

            // This replaces the parameterless factory from the field initializer. CreateSvrChannel
            // must come after it so that the first channel uses this binding and endpoint.
            m_objCFactory = new ChannelFactory<IPayLinqChannel>(binding, endPoint);

            // The channel is only created here, not opened; the first WebServices read opens it.
            CreateSvrChannel();

            try
            {
                var servicesToRun = new ServiceBase[] { new PAYLinqSvc() };
                // Run blocks until the service stops. An exception it raises is shown in a message
                // box only in an interactive session; otherwise it is dropped without being
                // logged.
                ServiceBase.Run(servicesToRun);
            }
            catch (Exception ex)
            {
                if (Environment.UserInteractive)
                {
                    MessageBox.Show(ex.ToString());
                }
            }
        }

        private static void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            // Both the event args and the exception are checked, so a null never reaches the log
            // call. When an inner exception is present, it is written as a second entry after the
            // outer one.
            if (e != null && e.Exception != null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, string.Format("FATAL THREAD EXCEPTION => {0}", e.Exception.ToString()));
                if (e.Exception.InnerException != null)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, string.Format("FATAL THREAD EXCEPTION (INNER EXCEPTION) => {0}", e.Exception.InnerException.ToString()));
                }
            }
            else
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "FATAL THREAD EXCEPTION (ThredExceptionEventArgs is NULL)");
            }
        }

        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // ExceptionObject is typed as object and is cast to Exception, both for the outer text
            // and for the inner one.
            if (e != null && e.ExceptionObject != null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, string.Format("FATAL UNHANDLED EXCEPTION => {0}", ((Exception)e.ExceptionObject).ToString()));
                if (((Exception)e.ExceptionObject).InnerException != null)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, string.Format("FATAL UNHANDLED EXCEPTION (INNER EXCEPTION) => {0}", ((Exception)e.ExceptionObject).InnerException.ToString()));
                }
            }
            else
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "FATAL UNHANDLED EXCEPTION (UnhandledExceptionEventArgs is NULL)");
            }
        }

        #region DATA SERVICE ACCESS

        /// <summary>
        /// The initializer gives a factory with no binding or endpoint. Main swaps in the
        /// configured one before any channel is made.
        /// </summary>
        internal static ChannelFactory<IPayLinqChannel> m_objCFactory = new ChannelFactory<IPayLinqChannel>();
        internal static void CreateSvrChannel()
        {
            _webServices = m_objCFactory.CreateChannel();
            // new TimeSpan(0, 0, 600) is 600 seconds, so each call on the channel may run for up
            // to ten minutes before it times out.
            _webServices.OperationTimeout = new TimeSpan(0, 0, 600);
        }
        internal static void CloseSvrChannel()
        {
            try
            {
                if (_webServices != null)
                {
                    // An ObjectDisposedException from Close is ignored; any other failure from
                    // Close reaches the caller.
                    _webServices.Close();
                }
            }
            catch (ObjectDisposedException) { }
        }
        internal static void OpenSvrChannel()
        {
            try
            {
                // An open channel is probed with IsAlive. Any other state goes to Open, and the
                // catches below sort out how that fails.
                if (_webServices != null && _webServices.State == CommunicationState.Opened)
                {
                    _webServices.IsAlive();
                }
                else
                {
                    _webServices.Open();
                }
            }
            catch (ObjectDisposedException)
            {
                // A channel that has been closed, for example by CloseSvrChannel, cannot be opened
                // again, so a new one is made from the factory and opened.
                CreateSvrChannel();
                _webServices.Open();
            }
            catch (CommunicationObjectFaultedException)
            {
                // A faulted channel cannot be reopened, so it is aborted and a new one is built.
                _webServices.Abort();
                CreateSvrChannel();
                _webServices.Open();
            }
            catch (InvalidOperationException) { }
        }
        private static IPayLinqChannel GetWebServices()
        {
            // Returns the shared field after OpenSvrChannel. If that call swallowed an
            // InvalidOperationException, the channel comes back in whatever state it was left in.
            OpenSvrChannel();
            return _webServices;
        }

        #endregion


    }
}
