/*
 * Appends a text entry, or an exception's message and stack trace, under a date heading to a log
 * file in the executing assembly's folder. The file is named from the assembly's full name
 * followed by _.log.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using ca.renvolia.EvriBex.extensions;

namespace ca.renvolia.EvriBex
{
    internal class GlobalUtils
    {
        #region public static methods

        public static void WriteLogEntry(Exception ex)
        {
            WriteLogEntry(ex.Message + Environment.NewLine + ex.StackTrace);
        }

        public static void WriteLogEntry(string logText)
        {
            // The heading holds only the long date form, without the time of day.
            var line = DateTime.Now.ToLongDateString() + Environment.NewLine + logText.Trim() + Environment.NewLine;

            // Nothing is written while a debugger is attached, and any file error is ignored.
            if (!Debugger.IsAttached)
            {
                try
                {
                    File.AppendAllText
                    (
                        Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                            string.Format("{0}_.log", Assembly.GetExecutingAssembly().FullName)), line
                    );
                }
                catch (Exception)
                {
                    // well there's not much we can do here
                }
            }
        }
        #endregion
    }
}
