/*
 * Drives the GlobalV2 terminal processor through the class fixture's Send, which takes an action
 * code, optionally an amount and a callback that edits the request, and checks the parsed reply.
 * xUnit shares one fixture across the class, so the terminal keeps its last transaction, open
 * preauth and batch between tests. Tests that need that state, such as the commit, the void and
 * the batch close, first create it themselves. Certain amounts make the terminal decline, cancel,
 * partly approve or wait, as the status tests show.
 */
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace EcrProcessors.Tests
{
    /// <summary>020 GlobalV2: the fullest copy of the ECR terminal code.</summary>
    public class GlobalV2Tests : IClassFixture<GlobalV2Fixture>
    {
        readonly GlobalV2Fixture f;
        public GlobalV2Tests(GlobalV2Fixture fixture) { f = fixture; }

        [Fact]
        public void Sale_is_approved_for_the_requested_amount()
        {
            var r = f.Send("00", "1250");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("A0000000031010", r.EmvAid);
            Assert.Matches("^[0-9]{6}$", r.AuthCode);
        }

        [Fact]
        public void Sale_over_the_serial_line_is_framed_with_LRC_and_acknowledged()
        {
            // CompType SERIAL with the fixture's SerialLinePort sends the same sale over the
            // serial path, and the reply must match the plain sale.
            var r = f.Send("00", "1250", q => { q.CompType = "SERIAL"; q.SerialPort = f.SerialLinePort.ToString(); });
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
        }

        [Fact]
        public void Ebt_sale_and_debit_card_type_reach_the_terminal_as_their_types()
        {
            Assert.Equal("EBTFOODSTAMP", f.Send("00", "1500", q => q.IsEBT = true).CardType);
            Assert.Equal("DEBIT", f.Send("00", "1000", q => q.CardType = "DB").CardType);
        }

        [Fact]
        public void Preauth_then_commit_completes_the_preauth()
        {
            var pre = f.Send("17", "3000");
            Assert.Equal("0", pre.ResponseCode);
            // The commit sends no amount, so the 3000 comes from the held preauth and its auth
            // code must match it.
            var commit = f.Send("18", "");
            Assert.Equal("0", commit.ResponseCode);
            Assert.Equal("3000", commit.ApprovedAmount);
            Assert.Equal(pre.AuthCode, commit.AuthCode);
            Assert.Equal("14", f.Send("18", "").ResponseCode); // nothing left to commit
        }

        [Fact]
        public void Refund_is_approved()
        {
            var r = f.Send("10", "500");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("500", r.ApprovedAmount);
        }

        [Fact]
        public void Void_cancels_the_last_transaction_and_refuses_other_original_types()
        {
            var sale = f.Send("00", "2200");
            // Only the original type is named, so the terminal must void the 2200 sale just made
            // and return its auth code; original type 17 is refused with -1.
            var v = f.Send("30", "", q => q.VoidOrigTransType = "00");
            Assert.Equal("0", v.ResponseCode);
            Assert.Equal(sale.AuthCode, v.AuthCode);
            Assert.Equal("VOIDED", v.HostRespText);
            var refused = f.Send("30", "", q => q.VoidOrigTransType = "17");
            Assert.Equal("-1", refused.ResponseCode);
        }

        [Fact]
        public void Force_is_approved()
        {
            var r = f.Send("04", "700", q => q.CashierNumber = "12");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("700", r.ApprovedAmount);
        }

        [Fact]
        public void Ping_answers_when_the_terminal_replies_30()
        {
            Assert.Equal("0", f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void Batch_close_reads_the_multi_part_totals_then_auto_close_finds_it_empty()
        {
            f.Send("00", "1250");
            f.Send("00", "1000", q => q.CardType = "DB");
            // Two sales go in first so the close has totals to read; the auto close that follows
            // finds the batch emptied and answers 15.
            var close = f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
            Assert.False(string.IsNullOrEmpty(close.BatchNo));
            var auto = f.Send("58", "");
            Assert.Equal("15", auto.ResponseCode);
            Assert.Equal("Batch Empty", auto.Verbiage);
        }

        [Fact]
        public void Terminal_statuses_give_decline_cancel_and_partial_codes()
        {
            // 1051 declines with 10 and 1052 cancels with 12. 1054 is approved for only 527 of the
            // 1054 asked, still code 0, with IsPartialApproval set.
            var decline = f.Send("00", "1051");
            Assert.Equal("10", decline.ResponseCode);
            Assert.Equal("Decline By Card Online", decline.Verbiage);
            Assert.Equal("12", f.Send("00", "1052").ResponseCode);
            var partial = f.Send("00", "1054");
            Assert.Equal("0", partial.ResponseCode);
            Assert.True(partial.IsPartialApproval);
            Assert.Equal("527", partial.ApprovedAmount);
        }

        [Fact]
        public async Task A_second_request_while_the_terminal_waits_for_a_card_is_busy_and_the_first_times_out()
        {
            // LongRunning gives the first sale its own thread, so it can block in the card wait
            // while the second request is sent.
            var waiting = Task.Factory.StartNew(() => f.Send("00", "1053"), TaskCreationOptions.LongRunning);
            Thread.Sleep(1500); // the first one is waiting for the card (4 s) by now
            var busy = f.Send("00", "1000");
            Assert.Equal("95", busy.ResponseCode);
            Assert.Equal("Terminal busy", busy.Verbiage);
            var timedOut = await waiting;
            Assert.Equal("13", timedOut.ResponseCode);
            Assert.Equal("Timed out on User Input", timedOut.Verbiage);
        }

        [Fact]
        public void Unreachable_terminal_and_unknown_action_are_refused()
        {
            // SerialPort 1 with the default connection type reaches no terminal, which is reported
            // as 200 with the not-responding text.
            var r = f.Send("00", "1250", q => q.SerialPort = "1");
            Assert.Equal("200", r.ResponseCode);
            Assert.Equal("The payment terminal is not responding", r.Verbiage);
            // The one-argument Send leaves the amount out, and the unknown action 99 returns -1.
            Assert.Equal("-1", f.Send("99").ResponseCode);
        }

        [Fact]
        public void A_serial_line_that_refuses_the_connection_is_reported_as_200()
        {
            // The serial connection to a port with nothing listening is refused and reported with
            // the same 200 as an unreachable terminal.
            var r = f.Send("00", "1250", q => { q.CompType = "SERIAL"; q.SerialPort = PayLinq.Tests.ProcessorProcess.FreePort().ToString(); });
            Assert.Equal("200", r.ResponseCode);
        }
    }
}
