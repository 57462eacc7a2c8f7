/*
 * Numbers log message kinds from Error (0) to Debug (4); default(LogContext) is Error.
 */
using System.Diagnostics;

namespace Galvatro.Logs
{
    public enum LogContext
    {
        Error = 0,
        Warning = 1,
        Information = 2,
        Settings = 3,
        Debug = 4
    }
}
