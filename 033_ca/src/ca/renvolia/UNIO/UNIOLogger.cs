using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;

namespace ca.renvolia.UNIO
{
  /// <summary>
  /// Logs text sent by local apps over a loopback TCP port, one message per connection, into a file
  /// named for the current day.
  /// </summary>
  public class UNIOLogger
  {
    #region Properties

    private LOG_LEVEL _logLevel = LOG_LEVEL.NONE;

    public enum LOG_LEVEL
    {
      NONE            = 0,
      INFORMATION     = 1,
      TRACE           = 2,
      TRACEDETAILED   = 3,
    }  

    public LOG_LEVEL LogLevel    
    {    
      get
      {
        return _logLevel;
      }
      set
      {
        _logLevel = value;
      }
    }

    private string _logPath = UNIOLogger.GetLogPath();
    public string LogFilename
    {
      get 
      {
        // Evaluated on every write, so entries go to a new file after midnight, e.g.
        // UNIO20240115.log then UNIO20240116.log.
        return System.IO.Path.Combine(_logPath, string.Format("UNIO{0}.log", DateTime.Today.ToString("yyyyMMdd")));
      }
    }

    #endregion

    #region Members
    
    //
    // Listen for Logging messages
    //
    private bool _shutdown = false;

    //
    // Listen for messages from other apps
    //
    private int _tcpListenerPort = 55555;
    private TcpListener _tcpListener;

    private System.Threading.Thread _unioLoggerListenerThread;

    #endregion

    #region Constructors

    //
    // Default Constructor
    //
    public UNIOLogger(int port)
    {
      _tcpListenerPort = port;
    }

    //
    // Custom constructor
    //
    public UNIOLogger(int port, LOG_LEVEL logLevel) : this(port)
    {
      LogLevel = logLevel;
    }

    #endregion

    #region Methods
    //
    // Private: Get the log path.  Start with path to this executable, remove the "Producer:Packages..." portion and replace it with "Log" 
    //
    private static string GetLogPath()
    {
      string assemblyPath = string.Empty;
      string logPath;

      try
      {
        assemblyPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        // Keeps the path up to where "Producer" starts and adds "Log"; if "Producer" is absent,
        // IndexOf gives -1, Substring throws and the catch falls back to the assembly folder.
        logPath = System.IO.Path.Combine(assemblyPath.Substring(0, assemblyPath.IndexOf("Producer")), "Log");

        if (System.IO.Directory.Exists(logPath) == false)
        {
          try
          {
            // A failure here is ignored, so later writes can fail if the folder does not exist.
            System.IO.Directory.CreateDirectory(logPath);
          }
          catch { }
        }
      }
      catch
      {
        // Stays empty if the assembly location itself could not be read.
        logPath = assemblyPath;
      }

      return logPath;
    }

    internal virtual void StartLoggerListener()
    {
      //
      // Start Listening for UNIO Messages
      //
      StartTcpListener();
    }

    //
    // This methos runs in a threads started by <StartTcpListener>. 
    //
    internal void TCP_ListenForLogginRequests()
    {
      // Nothing in the shown code sets _shutdown, so this loop runs until AcceptTcpClient throws,
      // which ends the thread.
      while (_shutdown == false)
      {
        try
        {
          //
          // As long as the listener is active, this method will be in blocked state waining for a connection request.  
          // When a connetion is received, the request is processed.
          //
          using (TcpClient connection = _tcpListener.AcceptTcpClient())
          {
            //
            // A connection has been made...
            //
            TCP_ProcessRequest(connection);
            connection.Close();
          }
        }
        finally
        {
        }

      }
    }

    internal void TCP_ProcessRequest(TcpClient connection)
    {
      string messageReceivedFromClient = string.Empty;

      try
      {
        using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
        {
          if (connection != null)
          {
            if (connection.Client.Connected)
            {
              // The outer loop stops only once some data has arrived or 60 seconds have passed;
              // each Receive blocks with no timeout of its own.
              DateTime maxElapseTime = System.DateTime.Now.AddSeconds(60);

              while (System.DateTime.Now < maxElapseTime && ms.Length == 0)
              {
                int bytesRead;
                do
                {
                  // Reads stop once nothing more is buffered, so a message sent in parts with a
                  // gap between them may be cut short.
                  byte[] data = new byte[16384];
                  bytesRead = connection.Client.Receive(data);
                  ms.Write(data, 0, bytesRead);

                }
                while (connection.Client.Available > 0 && bytesRead != 0);
              }
            }
          }

          // Incoming bytes are read as UTF-8, while WriteLog stores text as UTF-16.
          messageReceivedFromClient = System.Text.Encoding.UTF8.GetString(ms.ToArray());
        }
      }
      catch (SocketException)
      {
      }
      finally
      {
        // An empty or failed read logs nothing.
        if (messageReceivedFromClient.Length > 0)
        {
          WriteLog(messageReceivedFromClient);
        }
      }
    }

    //
    // This method registers a TCP socket to listen for connection requests from other
    // applications.
    //
    // In addition to requesting a connection, app can also send a text message requesting
    // something to be logged.  This is especially useful for working with device such ICT 
    // which requires more log than what we normally turn on, especially it crash.  We can 
    // then turn on trace logging and see what's going on by the time we get a crash dump
    //
    private void StartTcpListener()
    {
      try
      {
        // Bound to loopback only, so only apps on the same machine can reach it.
        _tcpListener = new TcpListener(IPAddress.Loopback, _tcpListenerPort);
        _tcpListener.Start();

        _unioLoggerListenerThread = new Thread(this.TCP_ListenForLogginRequests);
        _unioLoggerListenerThread.Start();
      }
      catch (System.Exception ex)
      {
        // Port conflicts and other start-up errors go to the log file rather than to the caller.
        WriteLog(string.Format("Unable to start TcpListener on port {0}", _tcpListenerPort) + " " + ex.ToString());
      }
    }

    /// <summary>
    /// async void: callers cannot wait on it or see its errors, and writes from different threads
    /// may interleave in the file.
    /// </summary>
    private async void WriteLog(string text)
    {
      try
      {
        // The "tt" AM/PM marker follows the 24-hour time, e.g. "2024/01/15 14:05:09 PM  text".
        string logString = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss tt  ") + text;

        if (logString.EndsWith(Environment.NewLine) == false) {logString += Environment.NewLine;}

        // FileShare.ReadWrite lets the file be read, and opened by other writers, while appending.
        using (System.IO.FileStream fs = new System.IO.FileStream(this.LogFilename, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite, 4096, true))
        {
          // UTF-16 with no byte-order mark; every write appends at the end of the file.
          byte[] data = System.Text.Encoding.Unicode.GetBytes(logString);
          await fs.WriteAsync(data, 0, data.Length);
        }
      }
      catch { }
      finally
      {
      }
    }
    #endregion
  }
}
