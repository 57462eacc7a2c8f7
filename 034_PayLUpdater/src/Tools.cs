using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Resources;
using System.Linq;

namespace PayLUpdater
{
    static class Tools
    {
        public const string TIME_FORMAT = "yyyy-MM-ddTHH:mm:ss";
        private static frmProgress g_fUpdateProgress = null;
        /// <summary>
        /// True when another process with this executable's name runs from this folder. The current
        /// process is always one of them, so the count must exceed 1.
        /// </summary>
        internal static bool IsUpdaterRunning()
        {
            var instanceInstallPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            // now see if our updater app has another instance of itself running in this same directory, just to be safe!
            return Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Path.GetFileName(Assembly.GetExecutingAssembly().Location)))
                            .Where(x => { return x.MainModule.FileName.StartsWith(instanceInstallPath, StringComparison.InvariantCultureIgnoreCase); })
                            .ToList().Count > 1;    // 1 is ourselves, more than 1 = another instance of us running
        }
        /// <summary>
        /// The form is kept in a static field so later label updates and ProgressClose can reach
        /// it. Calling this again replaces the reference.
        /// </summary>
        internal static void ProgressInit()
        {   //  create and show the update progress form
            g_fUpdateProgress = new frmProgress();
            g_fUpdateProgress.TopLevel = true;
            g_fUpdateProgress.Show();
        }

        internal static void ProgressUpdateLabel(string Msg)
        {   //  update the step label on the progress form

            if (g_fUpdateProgress != null)
            {
                g_fUpdateProgress.lbl_step.Text = Msg;
                // Refresh repaints right away, so the new text shows even while the calling thread
                // keeps working without pumping messages.
                g_fUpdateProgress.Refresh();
            }
        }

        internal static void ProgressClose()
        {   //  Close update progress form
            if (g_fUpdateProgress != null)
            {
                try
                {
                    // Exceptions from closing or disposing are swallowed, so tearing down the
                    // progress form never stops the caller.
                    g_fUpdateProgress.Close();
                    g_fUpdateProgress.Dispose();
                }
                catch { }
            }
        }
        public static bool SERVICE_WAS_RESTARTED = false;
    }
}
