using System;

namespace Galvatro.Logs
{
    /// <summary>
    /// Wraps a logging failure, keeping the given message and inner exception on a private field
    /// rather than on the base exception.
    /// </summary>
    public class LogException : Exception
    {
        private Exception LogEx;

        public LogException(string inMessage, Exception inInnerException)
        {
            LogEx = new Exception(inMessage, inInnerException);
        }
    }
}
