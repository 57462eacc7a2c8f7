/*
 * Relays messages between a processor and a remote client connection supplied by TCPClientReq. The
 * processor connects in on a randomly chosen local port. The constructor picks that port,
 * registers RouteMessageToProcessor as the pipe's handler for messages from the remote client, and
 * starts a thread. That thread accepts one processor connection and then polls it, wrapping each
 * reply with the terminal IP and port before sending it on to the remote client. Dispose sets the
 * cancel flag that ends the polling loop and closes the listener and the processor connection.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using PayLTool;

namespace BeldeTra
{
    class clsTerminalMsgRoute : IDisposable
    {
        public int RandomPort;
        private string m_TermRouteInfo;
        private TcpClient m_SvrProcessor;
        private TcpClient m_RemoteClient;
        private TcpListener m_Listener;
        private Thread m_TRouteThread;
        private const int READ_SIZE = 1024;
        private bool     m_Cancel = false;
        private Byte[]   m_bytRecData = new Byte[READ_SIZE];
        private StringBuilder m_sbData = new StringBuilder();

        public clsTerminalMsgRoute(String terminalIP, Int32 terminalPort, TCPClientReq clientPipe)
        {
            if (clientPipe == null) throw new Exception("Remote routing is not initialized");
            //set up random routing port
            Random r = new Random();
            // Next returns 45000 to 48999 and the clock adds 0 to 999, so the port ranges from
            // 45000 to 49998; 46000 at millisecond 250 gives 46250. If binding fails, the
            // SocketException catch ends the thread without logging.
            RandomPort = r.Next(45000, 49000) + DateTime.Now.Millisecond % 1000;
            m_TermRouteInfo = "<TERMINALIP>" + terminalIP + "</TERMINALIP><TERMINALPORT>" + terminalPort + "</TERMINALPORT>";
            m_RemoteClient = clientPipe.TPCClient;
            clientPipe.SubSystemHandling = new TCPClientReq.MsgProcessHandler(RouteMessageToProcessor);
            m_TRouteThread = new Thread(new ThreadStart(ListenforRouteMessage));
            m_TRouteThread.Name = "Renvolia service routing module";
            m_TRouteThread.Start();
        }

        private void ListenforRouteMessage()
        {
 
            try
            {
                TcpListener listener = new TcpListener(IPAddress.Any, RandomPort);
                m_Listener = listener;
                listener.Start();
                // If Dispose ran before this point, accepting is skipped and the finally block
                // stops the listener.
                if (m_Cancel) return;
                Logger.WriteDebugLog("Routing service listening on port " + RandomPort.ToString());
                // Blocks until the processor connects; Dispose stopping the listener makes this
                // throw SocketException, which ends the thread quietly.
                m_SvrProcessor = listener.AcceptTcpClient();
                Logger.WriteDebugLog("Routing receive on port " + RandomPort.ToString());
                if (m_SvrProcessor.Client.Connected)
                {
                    Logger.WriteDebugLog("client connection request accepted");
                    m_SvrProcessor.Client.NoDelay = true;
                    m_SvrProcessor.Client.DontFragment = true;
                }
                else 
                {
                    Logger.WriteDebugLog("Fail accepting client connection request");
                    return;
                }
                RouteMessageToClient();
            }
            catch (System.Threading.ThreadAbortException)
            {
            }
            catch (System.Net.Sockets.SocketException)
            {
            }
            catch (Exception ex)
            {
                Logger.WriteLog(ex);
            }
            finally
            {
                if (m_Listener != null) m_Listener.Stop();
            }
            return;
        }

        private void RouteMessageToClient()
        {
            Logger.WriteDebugLog("entering RouteMessage process...");
            // Polls every 100 ms instead of blocking, so the cancel flag is noticed within one
            // sleep while no data is pending.
            while (!m_Cancel)
            {
                //listen for response message from the processor and route it back to the Renvolia service
                if (m_SvrProcessor.Available > 0)
                {
                    Int32 bytes = 0;
                    Byte[] buffer = new Byte[READ_SIZE];
                    string msg = "";
                    // Reads only what is queued now; data that arrives after the queue empties is
                    // wrapped and sent as a separate message.
                    do
                    {
                        bytes = m_SvrProcessor.Client.Receive(buffer);
                        if (bytes > 0) msg += Encoding.ASCII.GetString(buffer, 0, bytes);
                    }
                    while (bytes > 0 && m_SvrProcessor.Client.Available > 0);

                    if (!string.IsNullOrEmpty(msg))
                    {
                        msg = m_TermRouteInfo + "<TRANS>" + msg + "</TRANS>";
                        Logger.WriteDebugLog("routing message to client:" + msg);
                        m_RemoteClient.Client.Send(Encoding.ASCII.GetBytes(msg));
                    }
                }
                Thread.Sleep(100);
            }
            Logger.WriteDebugLog("exiting RouteMessage process...");
        }

        /// <summary>
        /// A message that arrives before the processor has connected meets a null m_SvrProcessor;
        /// the exception is logged and the message is not sent.
        /// </summary>
        private void RouteMessageToProcessor(String Msg)
        {
            try
            {
                Logger.WriteDebugLog(Msg);
                if (!string.IsNullOrEmpty(Msg))
                {
                    Logger.WriteDebugLog("routing message to processor:" + Msg);
                    m_SvrProcessor.Client.Send(Encoding.ASCII.GetBytes(Msg));
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLog(ex);
            }
            return;
        }

        /// <summary>
        /// The cancel flag is set first so the relay loop exits. Closing the processor connection
        /// can make a Receive in progress throw, which the thread's catch absorbs. The remote
        /// client reference is only cleared, not closed.
        /// </summary>
        public void Dispose()
        {
            this.m_Cancel = true;
            try
            {
                if (m_Listener != null) m_Listener.Stop();
            }
            catch { ; }
            try
            {
                if (m_SvrProcessor != null)
                {
                    Logger.WriteDebugLog("closing processor connection");
                    m_SvrProcessor.Close();
                }
            }
            catch { ; }
            try
            {
                Logger.WriteDebugLog("releasing client connection");
                if (m_RemoteClient != null)
                {
                    m_RemoteClient = null;
                }
            }
            catch { ;}
        }

    }
}
