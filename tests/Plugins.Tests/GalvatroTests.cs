// 045 Galvatro: the plug-in as the engine joins it (GalvatroExample.Engine: created by CLSID, Init, SetConfiguration with the
// shipped ini files pointed at the peer, Open with a recording IPOS, Login, BeginTransaction, Tender) against a peer that
// answers as the service does. Needs MONO_IOMAP=all (the plug-in's log path is joined with "\") and the engine's data root.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using GalvatroExample;
using IPOSPlugin;
using Xunit;

namespace Plugins.Tests
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own folder, RecordingPOS
    /// and peer, and Dispose tears them down.
    /// </summary>
    public class GalvatroTests : IDisposable
    {
        /// <summary>
        /// Showing WinForms dialogs can install a different context on the test thread; Dispose
        /// puts this captured one back.
        /// </summary>
        private readonly SynchronizationContext _oldContext = SynchronizationContext.Current;
        /// <summary>
        /// A unique folder per test keeps the copied settings files apart.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "galvatro-" + Guid.NewGuid().ToString("N"));
        private readonly RecordingPOS _pos = new RecordingPOS();
        /// <summary>
        /// Stays null in tests that need no peer; Dispose allows for that.
        /// </summary>
        private ServicePeer _peer;
        private IPOSTransactionExtension_5_0_5 _plugin;

        private string MainIni => Path.Combine(_dir, "GalvatroMain.xml");
        private string LocalIni => Path.Combine(_dir, "GalvatroLocal.ini");

        static GalvatroTests()
        {
            // The engine's installation creates its data root (ProgramData\Galvatro); the plug-in logs below it.
            Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galvatro"));
        }

        /// <summary>The engine's start-up with the shipped settings, the host port pointed at <paramref name="port"/>.</summary>
        private void Start(int port, string minimumCredit = "0")
        {
            // Follows the engine's call order: settings files, create by path, Init,
            // SetConfiguration, Open, Login, then BeginTransaction. Tender relies on an open
            // transaction.
            Directory.CreateDirectory(_dir);
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            File.Copy(Path.Combine(bin, "GalvatroMain.xml"), MainIni);
            // Replace acts only on the exact text HostPort=32000 and MinimumCredit=0. If the
            // shipped file differs, the shipped values stay, without any error. MinimumCredit is
            // in hundredths: the settings test saves 2.50 as 250, so "500" means 5.00.
            File.WriteAllText(LocalIni, File.ReadAllText(Path.Combine(bin, "GalvatroLocal.ini"))
                .Replace("HostPort=32000", "HostPort=" + port).Replace("MinimumCredit=0", "MinimumCredit=" + minimumCredit));

            _plugin = Engine.CreatePlugin(Path.Combine(bin, "Galvatro.POS.Plugin.Renvolia.dll"));
            // Only Init's output is checked; the later steps reuse o, and their answers are not
            // checked.
            _plugin.Init("{ParamsVersion=1.8,SystemLang=en}", out string o);
            Assert.Contains("Res=0", o);
            // Doubled braces in the interpolated string give the literal { } of the call-string
            // format.
            _plugin.SetConfiguration($"{{MainIniFile='{MainIni}',LocalIniFile='{LocalIni}',StoreNumb=1,TermNumb=1}}", out o);
            // The RecordingPOS receives the plug-in's callbacks (DisplayMessage, Receipt,
            // Completion) that the tests inspect.
            _plugin.Open(_pos, "{}", out o);
            _plugin.Login("{CashierID=7,CashierLang=en,CashierName=Alex,CashierNumb=7}", out o);
            _plugin.BeginTransaction("{TransNumb=2001}", out o);
        }

        /// <summary>
        /// The amount is passed as tender, remaining and sale total alike, so one tender pays the
        /// whole sale. tenderOut is the plug-in's immediate answer; the final result arrives later
        /// in _pos.Completion.
        /// </summary>
        private string Tender(string amount, string card, out string tenderOut) =>
            Engine.Tender(_plugin, _pos, $"{{TenderFunction=104,TenderAmount={amount},RemainingToPay={amount},SaleTotalAmount={amount},CardArgument={card},ContextID=1}}", 10000, out tenderOut);

        public void Dispose()
        {
            // The peer is closed and the context restored before the folder is deleted; errors
            // during deletion are ignored.
            _peer?.Dispose();
            SynchronizationContext.SetSynchronizationContext(_oldContext);
            try { Directory.Delete(_dir, true); } catch (Exception) { }
        }

        [Fact]
        public void Tender_sale_is_sent_to_the_service_and_the_approval_handed_to_the_POS()
        {
            _peer = new ServicePeer(r => ServicePeer.Approved(r, "VISA SALE\r\nAPPROVED 00"));
            Start(_peer.Port);

            string after = Tender("12.34", "CREDIT", out string tenderOut);

            // Res=0 with a timeout means the tender was accepted for processing; the approval
            // comes through the POS completion below.
            Assert.Equal("{Res=0,Timeout=60}", tenderOut);
            var req = _peer.Requests.Single();
            // 12.34 is sent as 1234 in hundredths, and REQ_TRANS_ID is the TransNumb 2001 given to
            // BeginTransaction.
            Assert.Equal(("00", "00", "1234", "2001"), (req["REQUEST_TYPE"], req["ACTION_TYPE"], req["AMOUNT"], req["REQ_TRANS_ID"]));
            // The cashier is the CashierID from Login, and the CREDIT card argument is sent as CR.
            Assert.Equal(("1", "1", "7", "CR"), (req["LOCATION"], req["REGISTER"], req["CASHIER"], req["CARDTYPE"]));
            Assert.Contains(_pos.Calls, c => c.StartsWith("DisplayMessage") && c.Contains("Please wait"));
            // The receipt text from the reply is handed to the POS in two Receipt calls.
            Assert.Equal(2, _pos.Calls.Count(c => c.StartsWith("Receipt ") && c.Contains("VISA SALE") && c.Contains("APPROVED 00")));
            foreach (string part in new[] { "Res=1", "ApprovedAmount=12.34", "AuthNumber=AUTH2001", "CardNumber=************1111", "Function=130", "CashierID=7" })
                Assert.Contains(part, _pos.Completion);
            Assert.Contains("ApprovedAmount=12.34", after);
        }

        [Fact]
        public void Tender_refund_goes_as_action_10_and_the_licence_refusal_is_a_failed_tender()
        {
            _peer = new ServicePeer(ServicePeer.NotLicensed);   // a fresh installation refuses credit requests
            Start(_peer.Port);

            // REVERSAL goes as ACTION_TYPE 10 with a negative amount: 5.00 becomes -500.
            Tender("5.00", "REVERSAL", out _);

            Assert.Equal("10", _peer.Requests.Single()["ACTION_TYPE"]);
            Assert.Equal("-500", _peer.Requests.Single()["AMOUNT"]);
            // The licence refusal completes as Res=105 'Request not supported', not as an
            // approval.
            Assert.Equal("{Res=105,ResDesc='Request not supported'}", _pos.Completion);
        }

        [Fact]
        public void Tender_approval_without_CardCodePT_stays_an_approval_with_its_details()
        {
            // The service adds <CardCodePT> only when the processor names the card type.
            _peer = new ServicePeer(r => ServicePeer.Approved(r).Replace("<CardCodePT>VISA</CardCodePT>", ""));
            Start(_peer.Port);

            Tender("12.34", "CREDIT", out _);

            // Without CardCodePT the completion carries Function=104, the tender function, where
            // the first test's approval carries 130.
            foreach (string part in new[] { "{Res=1,", "ApprovedAmount=12.34", "Function=104", "Name='TEST CARD'", "CashierID=7" })
                Assert.Contains(part, _pos.Completion);
            Assert.Equal(2, _pos.Calls.Count(c => c.StartsWith("Receipt ")));
        }

        [Fact]
        public void Tender_reply_codes_map_to_POS_results()
        {
            // Each request takes the next code, in order, so the four tenders get 300, 304, 305
            // and 26.
            var codes = new Queue<string>(new[] { "300", "304", "305", "26" });
            _peer = new ServicePeer(r => ServicePeer.Tags("TransRespCode", codes.Dequeue(), "TransRespMsg", "HOST SAYS NO"));
            Start(_peer.Port);

            var results = new List<string>();
            for (int i = 0; i < 4; i++) { Tender("3.00", "DEBIT", out _); results.Add(_pos.Completion); }

            // The codes map 300→102, 304→107, 305→106 and 26→105, and TransRespMsg becomes
            // ResDesc.
            Assert.Equal(new[] { "{Res=102,ResDesc='HOST SAYS NO'}", "{Res=107,ResDesc='HOST SAYS NO'}", "{Res=106,ResDesc='HOST SAYS NO'}", "{Res=105,ResDesc='HOST SAYS NO'}" }, results);
        }

        [Fact]
        public void Call_string_with_a_quoted_last_value_and_a_line_ending_keeps_the_value()
        {
            // The quoted value contains a space and is followed by a closing brace and CRLF; the
            // parser returns it without the quotes.
            var block = POSPlugin.ParameterBlock.ParseParameters("{CashierID=7,CashierName='Alex Smith'}\r\n");
            Assert.Equal(("7", "Alex Smith"), (block["CashierID"], block["CashierName"]));
        }

        [Fact]
        public void Tender_below_minimum_credit_is_refused_and_no_service_is_a_communication_error()
        {
            // Binding to port 0 gets a free port; stopping the listener right away leaves nothing
            // listening on it, so connections are refused.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int closedPort = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Start(closedPort, minimumCredit: "500");

            // 2.00 is below the 5.00 minimum, so the tender is refused in the immediate answer and
            // never sent; no completion follows.
            Tender("2.00", "CREDIT", out string tenderOut);
            Assert.StartsWith("{Res=105,ResDesc='Tender amount is less than minimum credit amount", tenderOut);
            Assert.Null(_pos.Completion);

            // 20.00 passes the minimum, but the connection fails, which completes as Res=105 with
            // a communication error.
            Tender("20.00", "CREDIT", out tenderOut);
            Assert.Equal("{Res=105,ResDesc='Unable to communicate with the Renvolia service'}", _pos.Completion);
        }

        [Fact]
        public void Setup_settings_form_edits_and_saves_both_ini_files()
        {
            // The port does not matter here: the setup dialog makes no service calls.
            Start(32000);
            // Setup blocks in a modal dialog loop on this thread. The WinForms timer ticks inside
            // that loop, which lets it fill in and close the dialogs.
            var timer = new System.Windows.Forms.Timer { Interval = 50 };
            int ticks = 0;
            timer.Tick += (s, e) =>
            {
                if (++ticks > 200)   // 10 s: give up (the test fails on Changed=0) rather than hang
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.DialogResult = DialogResult.Cancel;
                    return;
                }
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    // The Tag marks the form as already edited, so later ticks don't edit it again
                    // or click Save twice.
                    if (f is Galvatro.POS.Plugin.Renvolia.UI.SettingsForm settings && settings.Tag == null)
                    {
                        settings.Tag = "edited";
                        settings.LOCAL_HostIpAddress = "127.0.0.1";
                        settings.LOCAL_HostPort = "32100";
                        settings.LOCAL_Timeout = "90";
                        settings.LOCAL_LocationId = "STORE9";
                        settings.LOCAL_RegisterId = "4";
                        settings.LOCAL_MinimumCreditAmout = "2.50";
                        settings.GLOBAL_TipAsOvertender = false;
                        settings.GLOBAL_TipPLUNumber = "9001";
                        settings.GLOBAL_TipFunctionNumber = "55";
                        var save = settings.Controls.Find("button_Save", true).OfType<Button>().Single();
                        settings.BeginInvoke((Action)(() => save.PerformClick()));   // clicked from the dialog's own loop
                    }
                    else if (!(f is Galvatro.POS.Plugin.Renvolia.UI.SettingsForm))
                        f.DialogResult = DialogResult.Yes;   // "Save changes to Renvolia configuration?"
                }
            };
            timer.Start();
            // Returns only when every dialog has closed, either through the save path or the
            // cancel after 200 ticks.
            _plugin.Setup("{}", out string o);
            timer.Dispose();

            Assert.Equal("{Res=0,Changed=1}", o);
            // The main file gets the entered amount 2.50 as 250, and DONATIONASTIP keeps its
            // shipped value.
            Assert.Equal("<RENVOLIASETTINGS><DONATIONASTIP>True</DONATIONASTIP><TIPASOVERTENDER>False</TIPASOVERTENDER><TIPFUNCTIONNUMBER>55</TIPFUNCTIONNUMBER>" +
                         "<TIPPLUNUMBER>9001</TIPPLUNUMBER><MINIMUMCREDITAMOUNT>250</MINIMUMCREDITAMOUNT></RENVOLIASETTINGS>", File.ReadAllText(MainIni));
            // The local file is written back whole, with every edited value and MinimumCredit 250.
            Assert.Equal("[Renvolia]\r\nHostIpAddress=127.0.0.1\r\nHostPort=32100\r\nTimeout=90\r\nLocationId=STORE9\r\nRegisterId=4\r\nMinimumCredit=250",
                         File.ReadAllText(LocalIni));
        }
    }
}
