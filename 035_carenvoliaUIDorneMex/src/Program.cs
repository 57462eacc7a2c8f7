using System;
using System.Linq;
using System.Windows.Forms;
using ca.renvolia.UI.DorneMex;

namespace ca.renvolia.UI.RuntimeConfigurationConsole
{
    static class Program
    {
        /// <summary>
        /// Commands (/closebatch, /setonline=..., /? ...) are run by the form's constructor, which
        /// exits when they are done; without them the console starts in the tray. /onlineoptions
        /// configures the console (ConfigureConsole) rather than being a command.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string[] commands = args.Where(a => !a.Trim('/').Equals("onlineoptions", StringComparison.OrdinalIgnoreCase)).ToArray();
            DorneMexForm console = new DorneMexForm(commands);
            console.ConfigureConsole(args);
            Application.Run(console);
        }
    }
}
