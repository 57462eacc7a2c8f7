using System;
using System.Diagnostics;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BeldeTra.Tests;
using ca.renvolia.UI.DorneMex;
using PayLinq.Tests;
using Xunit;

namespace DorneMex.Tests
{
    /// <summary>The service run in this process (BeldeTra.Tests' fixture), so that a sale can begin behind the licence check.</summary>
    [CollectionDefinition("service in process")]
    public class InProcessServiceCollection : ICollectionFixture<ServiceFixture>
    {
    }

    /// <summary>
    /// The console's reprint on the default printer: CUPS with the cups-pdf queue (.ci/run sets it up), which writes
    /// each printed job as a PDF into ~/PDF (cups-pdf.conf's Out), read back with pdftotext.
    /// </summary>
    [Collection("service in process")]
    public class ReprintTests
    {
        [Fact]
        public void ReprintPrintsTheLastReceiptOfTheRegister()
        {
            Assert.True(new PrinterSettings().IsValid, "No default printer: cupsd with the cups-pdf queue as the default is needed (.ci/run starts it; README, 035)");
            string pdfDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF");
            string[] before = Directory.Exists(pdfDir) ? Directory.GetFiles(pdfDir, "*.pdf") : new string[0];

            // the terminal stand-in on the seeded terminal T1's port
            Process terminal = ProcessorProcess.Start("wsterminal.exe", "47310", 47310, output: line => { });
            try
            {
                Assert.Equal("0", Driver.CreditDebit("00", "<AMOUNT>4321</AMOUNT>").Tag("TransRespCode"));
            }
            finally
            {
                ProcessorProcess.Stop(terminal);
            }

            using (new AtRegister("1", "1"))
            using (DorneMexForm console = new DorneMexForm(new string[0]))
            using (Dialogs dialogs = new Dialogs(f => DialogResult.OK))
            {
                console.ProcessCommandLineCommands(new[] { "/reprintlasttrans" });
                Assert.Empty(dialogs.Seen);
            }

            string text = null;
            for (int i = 0; i < 60 && string.IsNullOrWhiteSpace(text); i++, Thread.Sleep(500))
            {
                string pdf = Directory.Exists(pdfDir) ? Directory.GetFiles(pdfDir, "*.pdf").Except(before).FirstOrDefault() : null;
                if (pdf == null)
                    continue;
                using (Process p = Process.Start(new ProcessStartInfo("pdftotext", "-layout \"" + pdf + "\" -") { UseShellExecute = false, RedirectStandardOutput = true }))
                {
                    text = p.StandardOutput.ReadToEnd();
                    p.WaitForExit();
                }
                if (!string.IsNullOrWhiteSpace(text))
                    File.Delete(pdf);
            }
            Assert.False(string.IsNullOrWhiteSpace(text), "No page printed into " + pdfDir);
            Assert.Contains("43.21", text);
            Assert.Contains("XXXXXXXXXXXX0119", text);
        }
    }
}
