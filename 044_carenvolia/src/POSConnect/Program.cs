/*
 * Reads the command-line switches into static flags on POSConnectProcessor and POS_JalsaLixPOS,
 * exits if another copy of the executable is already running, and then runs POSConnectForm with
 * the listen interval. Matching ignores case, and switches can appear in any order.
 */
#region References

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ca.renvolia.POS.ThirdPartyPOS;

#endregion

namespace ca.renvolia.POSConnect
{
	static class Program
	{
        /// <summary>
        /// Set by /recycle; it makes ApplicationRunning skip the duplicate-process check.
        /// </summary>
        static bool _isRecycle = false;

		[STAThread]
		static void Main(string[] args)
		{
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);

		    int nListenIntervalMinutes = 0;

		    if (args.Length > 0)
		    {
		        foreach (string arg in args)
		        {
		            if (arg.ToLower().StartsWith("/forcetranslogging"))
		            {
		                POSConnectProcessor.ForceTransLogging = true;
		            }
		            else if (arg.ToLower().Equals("/diagnostics"))
		            {
                        POSConnectProcessor.DIAGNOSTICS = true;
		            }
		            else if (arg.ToLower().Equals("/delaystart"))
		            {
		                // /delaystart blocks startup for 10 seconds before the remaining arguments
		                // are read.
		                System.Threading.Thread.Sleep(10000);
		            }
                    else if (arg.ToLower().Equals("/recycle"))
		            {
                        _isRecycle = true;
		            }
                    else if (arg.ToLower().Equals("/nocheckforpixelprocess"))
                    {
                        POS_JalsaLixPOS.CheckForJalsaLixPosProcess = false;
                    }
                    else if (arg.ToLower().StartsWith("/interval="))
		            {
                        // The number after the 10-character /interval= prefix is multiplied by 60,
                        // so /interval=5 gives 300; text that does not parse leaves the value at
                        // 0.
                        if (Int32.TryParse(arg.Substring(10),out nListenIntervalMinutes))
                            nListenIntervalMinutes = nListenIntervalMinutes * 60;
		            }
                    else if (arg.ToLower().StartsWith("/deferpixel="))
		            {
                        // Only the prefix is checked; the value after the equals sign is not read.
                        POS_JalsaLixPOS.DEFER_LOAD_PAY_METHODS = true;
		            }
		        }
		    }

		    // Exits with -1 before any form is created, so a second copy never opens a window.
		    if (ApplicationRunning())
		    {
		        //Another instance is running
		        Environment.Exit(-1);
		    }

            Application.Run(new POSConnectForm(nListenIntervalMinutes));
		}

        static bool ApplicationRunning()
        {
            if (_isRecycle)
            {
                return false;
            }

            // The count includes the current process, so more than one means another copy with the
            // same executable name is running.
            return Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Path.GetFileName(Assembly.GetExecutingAssembly().Location))).ToList().Count > 1;
        }
	}
}
