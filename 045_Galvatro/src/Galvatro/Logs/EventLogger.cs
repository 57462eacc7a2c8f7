using System;
using System.Reflection;
using System.Diagnostics;

namespace Galvatro.Logs
{
    /// <summary>
    /// Last-resort sink used when file logging fails; every failure here is swallowed so reporting
    /// an error can never throw.
    /// </summary>
    public static class EventLogger
    {
        private const string kLogName = "Application";

        /// <summary>
        /// Log an application message using the Windows Event Log. Uses the application name as the source, falling back to the system log if the calling 
        /// user does not have permissions to create event sources in the registry.
        /// </summary>
        /// <param name="inException"></param>
        public static void LogApplication(Exception inException)
        {
            // The event source name is this assembly's simple name, so every caller of this class
            // shares one source.
            string lvAppName = Assembly.GetExecutingAssembly().GetName().Name.ToString();
            try
            {
                // Checking or creating a source touches the registry and may need elevated rights;
                // any failure drops to the catch branch.
                if (!EventLog.SourceExists(lvAppName))
                {
                    //Attempts to create an event sourcce.
                    EventLog.CreateEventSource(lvAppName, kLogName);
                }
                EventLog.WriteEntry(lvAppName, inException.ToString(), EventLogEntryType.Error);
            }
            catch (Exception)
            {
                //Couldn't attempt to create event source, thus we're going to write to the application event source.
                try
                {
                    // Fallback writes under the "Application" source name instead of a custom one;
                    // if that also fails the entry is lost silently.
                    EventLog.WriteEntry(kLogName, inException.ToString(), EventLogEntryType.Error);
                }
                catch { }
            }
        }

      /// <summary>
        /// Log an application message using the Windows Event Log. Uses the application name as the source, falling back to the system log if the calling 
        /// user does not have permissions to create event sources in the registry.
        /// </summary>
        /// <param name="inMessage"></param>
        public static void LogApplication(string inMessage)
        {
            // Same source lookup and fallback as the exception overload, but the text is written
            // as given.
            string lvAppName = Assembly.GetExecutingAssembly().GetName().Name.ToString();
            try
            {
                if (!EventLog.SourceExists(lvAppName))
                {
                    //Attempts to create an event sourcce.
                    EventLog.CreateEventSource(lvAppName, kLogName);
                }
                EventLog.WriteEntry(lvAppName, inMessage, EventLogEntryType.Error);
            }
            catch (Exception)
            {
                //Couldn't attempt to create event source, thus we're going to write to the application event source.
                try
                {
                    EventLog.WriteEntry(kLogName, inMessage, EventLogEntryType.Error);
                }
                catch { }
            }
        }
    }
}
