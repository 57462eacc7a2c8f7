using System;

namespace Galvatro.Logs
{
    /// <summary>
    /// Wraps a logging failure, keeping the given message and inner exception on the base exception
    /// and on a private field.
    /// </summary>
    public class LogException : Exception
    {
        private Exception LogEx;

        public LogException(string inMessage, Exception inInnerException)
            : base(inMessage, inInnerException)
        {
            LogEx = new Exception(inMessage, inInnerException);
        }
    }
}
