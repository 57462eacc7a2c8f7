/*
 * Drives the console's command-line jobs and its options window in this process, against the
 * shared service, and checks the result through the dialogs they open and the service's own state.
 * Each test builds a DorneMexForm and pairs it with a Dialogs helper, whose timer answers every
 * modal dialog and records its text in Seen in the order first shown. Results are read back from
 * the service: Configuration asks it for the current runtime configuration, and ServiceLog reads
 * its log files. The service is shared, so tests that switch offline or manual-entry mode call
 * SetOnline before and after to put the service back.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ca.renvolia.UI.DorneMex;
using ca.renvolia.UI.RuntimeConfigurationConsole;
using IxtaLin;
using IxtaLin.ca.renvolia;
using IxtaLin.My.Resources;
using IxtaLin.Tests;
using Xunit;

namespace DorneMex.Tests
{
    /// <summary>
    /// The console's commands and its window against the service of a fresh installation
    /// (IxtaLin.Tests' ServiceFixture). The commands run as the form's constructor runs them; one
    /// test starts the program itself. Without a licence, batch, VIP and card requests are refused
    /// by the service, and the console shows that refusal.
    /// </summary>
    [Collection("service")]
    public class ConsoleJobsTests
    {
        /// <summary>
        /// Sends an update whose only flag asks for the current settings; Assert.IsType fails the
        /// test unless the reply is a ProcessorRuntimeConfiguration, and returns it typed.
        /// </summary>
        private static ProcessorRuntimeConfiguration Configuration()
        {
            ProcessorRuntimeConfigurationUpdate request = new ProcessorRuntimeConfigurationUpdate();
            request.SetGetConfiguration(true);
            return Assert.IsType<ProcessorRuntimeConfiguration>(CommunicationController.SendConfigurationUpdate(request, true));
        }

        /// <summary>
        /// Turns offline mode and manual card entry off; the reply is ignored.
        /// </summary>
        private static void SetOnline()
        {
            ProcessorRuntimeConfigurationUpdate request = new ProcessorRuntimeConfigurationUpdate();
            request.SetUseOfflineMode(false);
            request.SetUseManualCardEntryMode(false);
            CommunicationController.SendConfigurationUpdate(request, true);
        }

        private static string ServiceLog()
        {
            // Joins every .log file in the installation's Log folder with newlines;
            // FileShare.ReadWrite lets the files be read while the running service still has them
            // open for writing.
            return string.Join("\n", Directory.GetFiles(Path.Combine(ServiceFixture.InstallDir, "Log"), "*.log")
                .Select(f => { using (StreamReader r = new StreamReader(new FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) return r.ReadToEnd(); }));
        }

        /// <summary>Runs the commands in a console, answering each dialog as answer says (default: Yes/OK).</summary>
        private static List<string> Run(Func<Form, DialogResult?> answer, params string[] commands)
        {
            // The using order creates Dialogs after the form and disposes it first; its timer
            // ticks from the message loop that each modal dialog runs, so dialogs opened during
            // the commands get answered before the call returns.
            using (DorneMexForm console = new DorneMexForm(new string[0]))
            using (Dialogs dialogs = new Dialogs(answer ?? (f => DialogResult.Yes)))
            {
                console.ProcessCommandLineCommands(commands);
                // Seen still holds the messages after the timer is disposed.
                return dialogs.Seen;
            }
        }

        private static T Find<T>(Form f, string name) where T : Control
        {
            // Searches nested controls too; Single throws when the name matches none or more than
            // one control, failing the test.
            return (T)f.Controls.Find(name, true).Single();
        }

        [Fact]
        public void ProgramRunsTheRuntimeCommandsAndExits()
        {
            // Starts online so that the offline result below comes from the command; the lambda
            // runs the console exe under mono from the installation folder, and after 60 s kills
            // it and throws a TimeoutException carrying the arguments.
            SetOnline();
            Func<string, int> console = args =>
            {
                ProcessStartInfo start = new ProcessStartInfo("mono", "RuntimeConfigurationConsole.exe " + args) { UseShellExecute = false, WorkingDirectory = ServiceFixture.InstallDir };
                using (Process p = Process.Start(start))
                {
                    if (!p.WaitForExit(60000))
                    {
                        p.Kill();
                        throw new TimeoutException(args);
                    }
                    return p.ExitCode;
                }
            };

            // a refund code first: the status that the console reads after it must not stop the next command
            Assert.Equal(0, console("/refundauthcode=RF42 /setmanualcardentry /setonline=false"));
            // The first run should leave offline and manual entry on, and the log should hold the
            // code in lower case (RF42 is logged as rf42).
            ProcessorRuntimeConfiguration config = Configuration();
            Assert.True(config.UseOfflineMode);
            Assert.True(config.UseManualCardEntryMode);
            Assert.Contains("Refund Authorization Code set to rf42", ServiceLog());

            // Exit code stays 0 either way: "maybe" leaves the service offline, while "1" switches
            // it online.
            Assert.Equal(0, console("/setonline=maybe"));
            Assert.True(Configuration().UseOfflineMode);
            Assert.Equal(0, console("/setonline=1"));
            Assert.False(Configuration().UseOfflineMode);
            SetOnline();
        }

        [Fact]
        public void HelpListsTheCommands()
        {
            // "/?" should open exactly one dialog whose text is the CONSOLEHELP resource, and each
            // command name below must appear in it.
            List<string> seen = Run(null, "/?");
            Assert.Equal(ca.renvolia.UI.RuntimeConfigurationConsole.Properties.Resources.CONSOLEHELP, seen.Single());
            foreach (string command in new[] { "/closebatch", "/autoclosebatch", "/reprintlasttrans", "/setonline=", "/setmanualcardentry", "/refundauthcode=",
                                               "/purchasegiftcard", "/cancelpurchasegiftcard", "/redeemgiftcard", "/cancelredeemgiftcard", "/pendingtransactions",
                                               "/cardoptions", "/balanceinquiry", "/validatelasttransaction", "/vipaddreward", "/vipsubtractreward" })
                Assert.Contains(command, seen[0]);
        }

        [Fact]
        public void BatchCommandsShowTheServicesRefusal()
        {
            // Location and Register are "1" for the job and set back to empty on dispose.
            using (new AtRegister("1", "1"))
            {
                // Each command gives one dialog carrying the service's refusal, so exactly two
                // messages are expected, in command order.
                List<string> seen = Run(null, "/closebatch", "/autoclosebatch");
                Assert.StartsWith("An error occured sending Batch Close", seen[0]);
                Assert.EndsWith("Request not supported", seen[0]);
                Assert.Equal("Batch close failed" + Environment.NewLine + "Request not supported", seen[1]);
                Assert.Equal(2, seen.Count);
            }
        }

        [Fact]
        public void GiftCardQueueCommands()
        {
            using (new AtRegister("L5", "R5"))
            {
                string pending = null;
                // Fills the purchase form with a card and amount 2500 and closes it with OK; the
                // queue window's caption and first grid cell are recorded before it is cancelled;
                // any other dialog gets Yes.
                List<string> seen = Run(f =>
                {
                    frmPurchaseGiftCardInput purchase = f as frmPurchaseGiftCardInput;
                    if (purchase != null)
                    {
                        purchase.CardNumber = "6000222233334444";
                        purchase.Amount = 2500;
                        return DialogResult.OK;
                    }
                    if (f is frmQueuedGiftCardTransactions)
                    {
                        pending = Find<Label>(f, "label_Caption").Text + ": " + Find<DataGridView>(f, "dataGridView_GiftCards").Rows[0].Cells[0].Value;
                        return DialogResult.Cancel;
                    }
                    return DialogResult.Yes;
                }, "/purchasegiftcard", "/pendingtransactions");
                // The purchase should now be the only gift card in the service's queue.
                Assert.Equal("6000222233334444", GiftCardServices.QueryQueuedGiftCardPurchase().GiftCards.Single().CardNumber);
                Assert.Equal("Pending Gift Card Sales / Refunds: 6000222233334444", pending);

                // a redemption waits while the purchase is queued
                seen = Run(null, "/redeemgiftcard", "/cancelpurchasegiftcard");
                // The redemption is refused while the purchase is queued; /cancelpurchasegiftcard,
                // confirmed with the default Yes, then empties the queue.
                Assert.StartsWith("A Gift Card purchase is pending", seen[0]);
                Assert.Empty(GiftCardServices.QueryQueuedGiftCardPurchase().GiftCards);

                // With the purchase queue empty, the redemption form is filled with another card
                // and 1500 and accepted.
                Run(f =>
                {
                    frmRedeemGiftCardInput redeem = f as frmRedeemGiftCardInput;
                    if (redeem != null)
                    {
                        redeem.CardNumber = "6000555566667777";
                        redeem.Amount = 1500;
                        return DialogResult.OK;
                    }
                    return DialogResult.Yes;
                }, "/redeemgiftcard");
                Assert.Equal("6000555566667777", GiftCardServices.QueryQueuedGiftCardRedemption().CardNumber);
                // Cancelling the redemption leaves the queued redemption's card number empty.
                seen = Run(null, "/cancelredeemgiftcard");
                Assert.Equal("", GiftCardServices.QueryQueuedGiftCardRedemption().CardNumber);
            }
        }

        [Fact]
        public void CardDialogAndVipCommands()
        {
            // Every tick adds the open dialog's type again, so the list holds repeats and is made
            // distinct below.
            List<Type> opened = new List<Type>();
            string last = null;
            List<string> seen = Run(f =>
            {
                opened.Add(f.GetType());
                if (f is frmValidateLastTrans)
                    last = Find<TextBox>(f, "textBox_LastTransaction_Renvolia").Text;
                // Matched by type name; the card number is typed and OK clicked here, and null
                // returned so the form closes through its own button rather than a forced result.
                if (f.GetType().Name == "frmCardInput")
                {
                    // the VIP card
                    Find<TextBox>(f, "txt_card_no").Text = "29001";
                    Find<Button>(f, "cmd_ok").PerformClick();
                    return null;
                }
                // Every other dialog is cancelled so the next command can run.
                return DialogResult.Cancel;
            }, "/cardoptions", "/balanceinquiry", "/validatelasttransaction", "/vipaddreward", "/vipsubtractreward");

            // The first three distinct types, in order of first opening, belong to the first three
            // commands.
            Assert.Equal(new[] { typeof(frmGiftCardOptions), typeof(frmQueryCardBalance), typeof(frmValidateLastTrans) }, opened.Distinct().Take(3));
            Assert.Contains("Trans Type:", last);
            // Seen also holds other dialogs' captions, so only the VIP messages are compared; both
            // should carry the service's refusal.
            string[] vip = seen.Where(m => m.StartsWith("VIP")).ToArray();
            Assert.Equal(new[] { "VIP Rewards could not be added (Request not supported)", "VIP Rewards could not be subtracted (Request not supported)" }, vip);
        }

        [Fact]
        public void WindowSetsOfflineTipRefundCodeAndManualEntry()
        {
            SetOnline();
            // Each step runs on one timer tick while the options form is the only modal form;
            // Dialogs.Click posts the click to the form's own loop, so any confirmation it opens
            // is answered by the same handler.
            Queue<Action<QuanedorProcessorOptionsForm>> steps = new Queue<Action<QuanedorProcessorOptionsForm>>(new Action<QuanedorProcessorOptionsForm>[]
            {
                o => Dialogs.Click(o.button_OnlineStatus),
                o => { o.textBox_OfflineAuthorizationNumber.Text = "OFF7"; Dialogs.Click(o.button_OnlineStatus); },
                o => { o.textBox_TipAmount.Text = "abc"; Dialogs.Click(o.button_SetTipAmount); },
                o => { o.textBox_TipAmount.Text = "2.50"; Dialogs.Click(o.button_SetTipAmount); },
                o => { o.textBox_RefundAuthorizationCode.Text = "RC9"; Dialogs.Click(o.button_SetRefundAuthorizationCode); },
                o => Dialogs.Click(o.button_ManualCardEntry),
            });
            string status = null;

            using (DorneMexForm console = new DorneMexForm(new string[0]))
            using (Dialogs dialogs = new Dialogs(f =>
            {
                QuanedorProcessorOptionsForm options = f as QuanedorProcessorOptionsForm;
                if (options == null)
                    return DialogResult.Yes;
                // While a message box opened by a step is still up, neither a step nor a close
                // happens, so the steps stay in order.
                if (Application.OpenForms.Cast<Form>().Count(x => x.Modal) > 1)
                    return null;
                if (steps.Count > 0)
                {
                    steps.Dequeue()(options);
                    return null;
                }
                // After the six steps the status label is read, then the form is cancelled.
                status = options.label_Status.Text;
                return DialogResult.Cancel;
            }))
            {
                // Configures the console with /onlineoptions, shows it, then opens the options
                // dialog, which returns once the handler cancels it.
                console.ConfigureConsole(new[] { "/onlineoptions" });
                console.Show();
                console.ShowQuanedorProcessorOptions();

                // Expected order: the window's caption, then per step: the missing authorization
                // number, the offline confirmation with OFF7, the invalid tip, two messages
                // formatted with 2.50, two with RC9, then the manual-entry confirmation and its
                // result.
                Assert.Equal(new[]
                {
                    "Processor Options",
                    "Offline Authorization Number is required to go OFFLINE",
                    "Set Payment Processing to OFFLINE?",
                    "Tip Amount abc is not valid.  Please enter a valid tip amount",
                    string.Format(__StandardMessages.RCC_0131, "2.50"), string.Format(__StandardMessages.RCC_0132, "2.50"),
                    string.Format(__StandardMessages.RCC_0121, "RC9"), string.Format(__StandardMessages.RCC_0122, "RC9"),
                    "Switch to MANUAL Card Entry for the next transaction?", __StandardMessages.RCC_0140
                }, dialogs.Seen);
            }

            // The window's changes should reach the service: offline with OFF7 and manual entry
            // on, and the log holds the tip and the refund code exactly as typed.
            ProcessorRuntimeConfiguration config = Configuration();
            Assert.True(config.UseOfflineMode);
            Assert.Equal("OFF7", config.OfflineAuthorizationNumber);
            Assert.True(config.UseManualCardEntryMode);
            Assert.StartsWith("Payment processing: OFFLINE (authorization OFF7)", status);
            Assert.Contains("Tip Amount set to 2.50", ServiceLog());
            Assert.Contains("Refund Authorization Code set to RC9", ServiceLog());
            // Puts the service back online for the tests that follow.
            SetOnline();
        }
    }
}
