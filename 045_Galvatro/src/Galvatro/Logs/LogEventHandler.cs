/*
	To allow a class to raise an event, you need to go through 3 basic steps:

		-the class publishes a set of events on which another class may register
		-the other class must register a listener
		-the class must raise an event to inform the class

	note: use Eventhandlers instead of LogEventHandler if you make an event that is compatible with everything or if you want to customise the sender and not having the EventArgs.Empty
*/

namespace Galvatro.Logs
{
    using System;


    /// <summary>
    /// The callback receives the severity context and the message text. Unlike EventHandler, it has
    /// no sender or EventArgs.
    /// </summary>
    public delegate void LogEventHandler(LogContext inLogContext, string inMessage);
}
