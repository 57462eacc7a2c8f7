/*
 * Appends timestamped lines to a daily-named update log in a Log folder beside the assembly. The
 * writer is opened on the first write and kept open until CloseLogger runs. WriteUpdateLog and
 * CloseLogger swallow every exception.
 */
using System;
using System.IO;
using System.Reflection;

namespace PayLUpdater
{
	internal static class Logger
	{
        /// <summary>
        /// Writer for the update log. It is null before the first write and again after
        /// CloseLogger, so the next write reopens it.
        /// </summary>
        private static StreamWriter m_objErrLogFile;
		private static StreamWriter m_objDbugLogFile;

   
        /// <summary>
        /// Releases each writer in its own try block, so a failure on one still lets the other
        /// close.
        /// </summary>
        internal static void CloseLogger()
		{
			try
			{
				if (m_objErrLogFile != null)
				{
					m_objErrLogFile.Flush();
					m_objErrLogFile.Close();
					m_objErrLogFile.Dispose();
					m_objErrLogFile = null;
				}
			}
			catch
			{
			}
			finally
			{
			}
			try
			{
				if (m_objDbugLogFile != null)
				{
					m_objDbugLogFile.Flush();
					m_objDbugLogFile.Close();
					m_objDbugLogFile.Dispose();
					m_objDbugLogFile = null;
				}
			}
			catch
			{
			}
			finally
			{
			}
		}

        internal static void WriteUpdateLog(string strMsg)
		{
            try
            {
                if (m_objErrLogFile == null)
                {
                    string sLogPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    sLogPath = Path.Combine(sLogPath, "Log");
                    if (!Directory.Exists(sLogPath))
                    {
                        Directory.CreateDirectory(sLogPath);
                    }
                    // The file name uses the date on which the writer was opened, and the writer
                    // appends to any existing file. Because the writer stays open past midnight,
                    // later lines keep going into that same file.
                    m_objErrLogFile = new StreamWriter(Path.Combine(sLogPath, "Update" + DateTime.Now.ToString("yyyyMMdd") + ".log"), true);
                    m_objErrLogFile.AutoFlush = true;
                }

                lock (m_objErrLogFile)
                {
                    m_objErrLogFile.WriteLine(string.Format("{0}    {1}", DateTime.Now.ToString("MM/dd/yy hh:mm:ss tt"), strMsg));
                }


            }
            catch
            {
            }
		}

        internal static void WriteDebugLog(string strMsg)
        {
        }

        /// <summary>
        /// Writes the exception's full ToString text, including its stack trace, to the update log.
        /// </summary>
        internal static void WriteLog(Exception exLog)
		{
			
		    WriteUpdateLog(exLog.ToString());
		    
		}

    }
}
