using System;
using System.Reflection;

namespace ca.renvolia.SynoRex
{
    class GlobalUtils
    {
		#region Error Handling
		/// <summary>
		/// Only the message and the stack trace are written; the inner exception is left out.
		/// </summary>
		public static void WriteLogEntry(Exception ex)
		{
			WriteLogEntry(ex.Message + Environment.NewLine + ex.StackTrace);
		} // WriteLogEntry
		public static void WriteLogEntry(String logText)
		{
			String text = DateTime.Now.ToLongDateString() + Environment.NewLine + logText.Trim() + Environment.NewLine;
			// Nothing is written while a debugger is attached.
			if (!System.Diagnostics.Debugger.IsAttached)
			{
				try
				{
					// The log file name is the assembly full name, commas and spaces included,
					// followed by "_.log", and it sits next to the assembly.
					System.IO.File.AppendAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), String.Format("{0}_.log", Assembly.GetExecutingAssembly().FullName)), text);
				} // try
				catch (Exception)
				{
					// DO NOTHING
					// we are not going to crash the app if the (f)log won't write
				} // catch
			} // if
		} // WriteLogEntry
		#endregion

    }
}
