/*
 * Receives log text from clients over a TCP port and appends it, timestamped, to a daily file.
 * StartLoggerListener opens a TcpListener and starts a background thread that accepts one
 * connection at a time, reads what the client sends and passes the text to WriteLog. The log
 * folder is fixed per instance by GetLogPath. The file name is rebuilt from today's date on each
 * write, so entries after midnight go to a new file.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Net;
using System.Reflection;
using System.Threading;

namespace ca.renvolia.UNIO
{
    public class UNIOLogger
    {
        public enum LOG_LEVEL
        {
            NONE,
            INFORMATION,
            TRACE,
            TRACEDETAILED
        };
        public LOG_LEVEL LogLevel { get; set; }
        public string LogFilename
        {
            get
            {
                // Yields "UNIO" followed by the date as eight digits in year-month-day order, plus
                // ".log".
                return Path.Combine(_logPath, String.Format("UNIO{0}.log", DateTime.Today.ToString("yyyyMMdd")));
            }
        }
        private string _logPath = GetLogPath();

        private bool _shutdown = false;
        /// <summary>
        /// Both constructors overwrite this, so the initial value is never used for listening.
        /// </summary>
        private int _tcpListenerPort = 55555;
        private TcpListener _tcpListener = null;
        private Thread _unioLoggerListenerThread = null;

        public UNIOLogger(int port)
        {
            _tcpListenerPort = port;
        }

        public UNIOLogger(int port, LOG_LEVEL logLevel) : this(port)
        {
            LogLevel = logLevel;
        }

        internal virtual void StartLoggerListener()
        {
            StartTcpListener();
        }

        /// <summary>
        /// Takes the part of the assembly's folder path before "Producer" and appends "Log"; for
        /// example, a folder of X\Producer\bin gives X\Log. If "Producer" is absent, IndexOf
        /// returns -1, Substring throws, and the catch falls back to the assembly's own folder. A
        /// failed directory creation is ignored and the path is still returned.
        /// </summary>
        private static string GetLogPath()
        {
            string exeFolder = String.Empty;
            string logPath = String.Empty;
            try
            {
                exeFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                logPath = Path.Combine(exeFolder.Substring(0, exeFolder.IndexOf("Producer")), "Log");

                if (Directory.Exists(logPath) == false)
                {
                    try { Directory.CreateDirectory(logPath); }
                    catch { }
                }
            }
            catch { logPath = exeFolder; }
            return logPath;
        }

        private void StartTcpListener()
        {
            // Failures are written to the log file rather than thrown, so the caller gets no
            // signal that listening failed.
            try
            {
                _tcpListener = new TcpListener(IPAddress.Any, _tcpListenerPort);
                _tcpListener.Start();
                _unioLoggerListenerThread = new Thread(TCP_ListenForLogginRequests);
                // A background thread does not keep the process alive after foreground threads
                // end.
                _unioLoggerListenerThread.IsBackground = true;
                _unioLoggerListenerThread.Start();
            }
            catch (Exception ex)
            {
                WriteLog(String.Format("Unable to start TcpListener on port {0}", _tcpListenerPort) + " " + ex.ToString());
            }
        }

        internal void TCP_ListenForLogginRequests()
        {
            // Connections are handled one after another on this thread, so a slow client delays
            // every later one.
            while (!_shutdown)
            {
                using (TcpClient connection = _tcpListener.AcceptTcpClient())
                {
                    TCP_ProcessRequest(connection);
                    connection.Close();
                }
            }
        }

        internal void TCP_ProcessRequest(TcpClient connection)
        {
            string textToWrite = String.Empty;
            try
            {
                using (MemoryStream tcpStream = new MemoryStream())
                {
                    if ((connection != null) && (connection.Client.Connected))
                    {
                        DateTime durationTimeout = DateTime.Now.AddSeconds(60);
                        // Waits up to 60 seconds for the first bytes. Once anything has been read,
                        // the outer loop stops.
                        while ((DateTime.Now < durationTimeout) && (tcpStream.Length == 0))
                        {
                            int total = 0;
                            do
                            {
                                Byte[] data = new byte[16384];
                                total = connection.Client.Receive(data);
                                tcpStream.Write(data, 0, total);
                            } while ((connection.Client.Available > 0) && (total != 0));
                        }
                    }
                    // Text is decoded as UTF-8 from whatever bytes were collected.
                    textToWrite = Encoding.UTF8.GetString(tcpStream.ToArray());
                }
            }
            catch (SocketException)
            {
            }
            finally
            {
                // On a SocketException textToWrite is still empty, so nothing is logged for that
                // connection.
                if (textToWrite.Length > 0) { WriteLog(textToWrite); }
            }
        }

        /// <summary>
        /// async void means callers never wait for the write, and any error, such as a locked or
        /// missing folder, is silently dropped.
        /// </summary>
        private async void WriteLog(string text)
        {
            try
            {
                string textToWrite = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss tt  ") + text;
                if (!textToWrite.EndsWith(Environment.NewLine)) { textToWrite += Environment.NewLine; }
                // Each call opens the file afresh in append mode. FileShare.ReadWrite lets
                // overlapping writes and outside readers open it at the same time.
                using (FileStream fs = new FileStream(LogFilename, FileMode.Append, FileAccess.Write, FileShare.ReadWrite, 4096, useAsync: true))
                {
                    // Encoding.Unicode writes UTF-16, unlike the UTF-8 used when decoding received
                    // data.
                    Byte[] encodedText = Encoding.Unicode.GetBytes(textToWrite);
                    await fs.WriteAsync(encodedText, 0, encodedText.Length);
                };
            }
            catch { }
        }
    }
}
