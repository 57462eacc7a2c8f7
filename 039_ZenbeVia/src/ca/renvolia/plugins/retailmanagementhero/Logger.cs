/*
 * Buffers timestamped log lines in a shared queue and writes them from a background thread to a
 * daily file in a Log folder beside the assembly. WriteLog formats each line and enqueues it under
 * a lock. Init starts the thread that drains the queue about once a second, and Shutdown clears
 * the running flag so that thread exits once the queue is empty. If creating the folder or
 * enqueuing a line fails, logging is turned off for the rest of the process.
 */
using System;
using System.Reflection;
using System.IO;
using System.Collections.Generic;
using System.Threading;

namespace ca.renvolia.plugins.retailmanagementhero
{
    static class Logger
    {
        internal static String LOG_FOLDER = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Log");
        /// <summary>
        /// Set after the first successful check, so WriteLog tests for the folder only once.
        /// </summary>
        internal static Boolean LOG_FOLDER_VERIFIED = false;
        /// <summary>
        /// Cleared when creating the folder or enqueuing fails. Nothing sets it again, so every
        /// later WriteLog call returns at once.
        /// </summary>
        internal static Boolean LOGGING_ENABLED = true;
        internal static Queue<String> LOG_QUEUE = new Queue<String>();
        private static Boolean _running = false;
        private static Thread _loggingThread;

        internal enum LOG_TYPES { DEBUG, INFO, WARNING, ERROR };

        public static void Init()
        {
            WriteLog(LOG_TYPES.DEBUG, "Initializing Logger");
            _loggingThread = new Thread(() =>
            {
                // Any exception, such as a failed append, ends the thread silently. WriteLog still
                // queues lines afterwards, but nothing writes them.
                try
                {
                    WriteLog(LOG_TYPES.DEBUG, "Logger running");
                    _running = true;

                    // Because the condition also checks the queue, the thread finishes writing
                    // lines queued before Shutdown cleared _running, then exits.
                    while (_running || LOG_QUEUE.Count > 0)
                    {
                        while (LOG_QUEUE.Count > 0)
                        {
                            String line;
                            lock (LOG_QUEUE) { line = LOG_QUEUE.Dequeue(); }
                            // There is one file per day. The name takes the date at write time, so
                            // a line queued just before midnight but written after it goes into
                            // the new day's file.
                            File.AppendAllText(Path.Combine(LOG_FOLDER, "GarreRio_" + DateTime.Now.ToString("yyyy-MM-dd") + ".log"), line);
                        }

                        System.Threading.Thread.Sleep(1000);
                    }
                }
                catch (Exception) { }
            });

            _loggingThread.Start();
        }

        public static void Shutdown()
        {
            WriteLog(LOG_TYPES.DEBUG, "Shutting down Logger");
            _running = false;

        }

        public static void WriteLog(LOG_TYPES logType, String logText, Exception e = null)
        {
            //  if logging is disabled, or if we're not debugging and the log type is debug, don't even log it
            if (!LOGGING_ENABLED)
                return;

            // DEBUG lines are dropped unless the payment extension controller's ENABLE_DEBUG flag
            // is set.
            if (logType == LOG_TYPES.DEBUG && !RenvoliaRMHPaymentExtensionController.ENABLE_DEBUG)
                return;

            if (!LOG_FOLDER_VERIFIED)
            {
                if (!Directory.Exists(LOG_FOLDER))
                {
                    try
                    {
                        Directory.CreateDirectory(LOG_FOLDER);
                    }
                    catch (Exception)
                    {
                        LOGGING_ENABLED = false;
                        return;
                    }
                }

                LOG_FOLDER_VERIFIED = true;
            }

            try
            {
                // Each line is the timestamp to milliseconds, a tab, the level name, a tab, the
                // text, then the exception's full ToString() when one is given, ended with CRLF.
                lock (LOG_QUEUE) LOG_QUEUE.Enqueue(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\t" + logType.ToString() + "\t" + logText + (e != null ? e.ToString() : "") + "\r\n");
            }
            catch (Exception)
            {
                LOGGING_ENABLED = false;
            }
        }
    }
}
