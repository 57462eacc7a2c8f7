/*
 * Runs the Givex gift processor against the fixture's Givex host over TLS. It checks balances in
 * cents, the host's error codes, the local health check and the timeout path. Void names its
 * original by AuthCode in VoidTransID, while reversal uses the MessageIdentifier that the original
 * was sent with.
 */
using System;
using System.Diagnostics;
using Xunit;
using ZenbeVia;

namespace GiftProcessors.Tests
{
    /// <summary>
    /// Processor 015 (Givex) started as the service starts it ("port|localhost|hostport|..."),
    /// against the Givex host stand-in (stubs/givex-host) over TLS with the localhost certificate.
    /// </summary>
    [Collection("gift")]
    public class GivexTests
    {
        readonly GiftFixture _fx;
        readonly int _port;

        public GivexTests(GiftFixture fx)
        {
            _fx = fx;
            // Start launches the processor with localhost and the Givex host's port once, and
            // later instances reuse the cached port.
            _port = fx.Start("Givex", "localhost|" + fx.Givex.Port + "|||FALSE|FALSE|||0||FALSE|FALSE|0|clientId=1");
        }

        ProcessorResponseParam Send(string action, string card, string amount, Action<ProcessorRequestParam> fill = null)
        {
            var request = new ProcessorRequestParam
            {
                Action = action, AccountNumber = card, Amount = amount, MessageIdentifier = _fx.NextId(),
                ClientUID = "U1", ClientPwd = "P1", TransTO = "10000",
            };
            // fill runs after the initializer, so a test can capture the generated
            // MessageIdentifier before sending.
            if (fill != null)
                fill(request);
            return _fx.Send(_port, request);
        }

        /// <summary>
        /// Ticks modulo 10^12 after 6034 gives each balance test its own card on the shared host.
        /// </summary>
        static string NewCard() { return "6034" + DateTime.Now.Ticks % 1000000000000L; }

        [Fact]
        public void Activate_top_up_redeem_and_balance_keep_the_card_balance()
        {
            string card = NewCard();
            var activate = Send("00", card, "25.00");
            Assert.Equal("0", activate.ResponseCode);
            Assert.Equal("2500", activate.ApprovedAmount);
            Assert.Equal("2500", activate.CardBalance);
            Assert.Matches("^[0-9]+$", activate.AuthCode);
            Assert.Equal("GIVEXGC", activate.CardType);
            // 2500 plus 1550 makes 4050, and the 1025 redeem leaves 3025. The balance query
            // reports approved amount 0.
            Assert.Equal("4050", Send("01", card, "15.50").CardBalance);
            var redeem = Send("10", card, "10.25");
            Assert.Equal("0", redeem.ResponseCode);
            Assert.Equal("1025", redeem.ApprovedAmount);
            Assert.Equal("3025", redeem.CardBalance);
            var balance = Send("20", card, "");
            Assert.Equal("0", balance.ResponseCode);
            Assert.Equal("3025", balance.CardBalance);
            Assert.Equal("0", balance.ApprovedAmount);
        }

        [Fact]
        public void Activating_an_active_card_is_resent_as_a_top_up()
        {
            string card = NewCard();
            Send("00", card, "10.00");
            // The second activation goes as a top-up, so 1000 plus 500 makes 1500.
            var again = Send("00", card, "5.00");
            Assert.Equal("0", again.ResponseCode);
            Assert.Equal("1500", again.CardBalance);
        }

        [Fact]
        public void Void_and_reversal_undo_the_original_once()
        {
            string card = NewCard();
            Send("00", card, "20.00");
            var redeem = Send("10", card, "8.00");
            // The 800 redeem takes 2000 down to 1200, and the void brings it back to 2000. Voiding
            // the same AuthCode again answers 6.
            var voided = Send("30", card, "8.00", r => r.VoidTransID = redeem.AuthCode);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("2000", voided.CardBalance);
            var twice = Send("30", card, "8.00", r => r.VoidTransID = redeem.AuthCode);
            Assert.Equal("6", twice.ResponseCode);
            Assert.Equal("Transaction not found", twice.Verbiage);

            string topUpId = null;
            // The top-up's id, caught in fill, lets the reversal take 2400 back to 2000; a repeat
            // answers 6.
            Send("01", card, "4.00", r => topUpId = r.MessageIdentifier);
            var reversal = Send("50", card, "4.00", r => r.VoidTransID = topUpId);
            Assert.Equal("0", reversal.ResponseCode);
            Assert.Equal("2000", reversal.CardBalance);
            Assert.Equal("6", Send("50", card, "4.00", r => r.VoidTransID = topUpId).ResponseCode);
        }

        [Fact]
        public void Host_errors_come_back_with_their_code_and_message()
        {
            string card = NewCard();
            Send("00", card, "5.00");
            // With 5.00 on the card, a 9.00 redeem gives 9 and 1.51 gives 5. An unknown card gives
            // 2, and an empty ClientPwd gives 1.
            var insufficient = Send("10", card, "9.00");
            Assert.Equal("9", insufficient.ResponseCode);
            Assert.Equal("Insufficient funds", insufficient.Verbiage);
            Assert.Equal("5", Send("10", card, "1.51").ResponseCode);
            Assert.Equal("2", Send("20", NewCard(), "").ResponseCode);
            Assert.Equal("1", Send("01", card, "1.00", r => r.ClientPwd = "").ResponseCode);
        }

        [Fact]
        public void Health_check_answers_without_the_host_and_unknown_actions_are_refused()
        {
            // Action 40 answers 0 with no card and no host call. Action 77 returns -1 with the
            // action named in the text.
            Assert.Equal("0", Send("40", "", "").ResponseCode);
            var unknown = Send("77", "", "");
            Assert.Equal("-1", unknown.ResponseCode);
            Assert.Equal("Unsupported functionality: 77", unknown.Verbiage);
        }

        [Fact]
        public void A_host_slower_than_TransTO_fails_the_request_without_waiting_for_it()
        {
            string card = NewCard();
            Send("00", card, "5.00");
            var watch = Stopwatch.StartNew();
            // The stand-in answers amounts ending in 98 cents after 3 s. On Mono the read timeout is
            // reported as WSAEWOULDBLOCK, not WSAETIMEDOUT, so the processor answers -1, not -2.
            var late = Send("01", card, "1.98", r => r.TransTO = "1000");
            // TransTO 1000 must end the request long before the 3 s answer, so 2900 ms or more
            // means the processor waited.
            Assert.True(watch.ElapsedMilliseconds < 2900, "waited " + watch.ElapsedMilliseconds);
            Assert.Equal("-1", late.ResponseCode);
        }
    }
}
