/*
 * Runs gift processor 014 against the gateway started by StartGateway014 and checks each reply's
 * amount in cents, the card balance and the refusal codes. Every test first activates a fresh card
 * from NewCard with action 33. Balances therefore start from a known value, even though all tests
 * share one gateway and one processor process.
 */
using System;
using Xunit;
using ZenbeVia;

namespace GiftProcessors.Tests
{
    /// <summary>
    /// Processor 014 (GiftCardUniversal) started as the service starts it ("port|||||...|clientId=..."),
    /// against the gateway stand-in at the address it names, https://paymentgateway.example
    /// (/etc/hosts maps the name to 127.0.0.1; the stand-in serves paymentgateway.pfx on port 443).
    /// </summary>
    [Collection("gift")]
    public class GiftCardUniversalTests
    {
        readonly GiftFixture _fx;
        readonly int _port;

        public GiftCardUniversalTests(GiftFixture fx)
        {
            _fx = fx;
            // Runs for every test instance. The gateway starts only the first time, and the call
            // throws if paymentgateway.example is not loopback.
            fx.StartGateway014();
            _port = fx.Start("GiftCardUniversal", "||||62|FALSE|FALSE|||0||FALSE|FALSE|0|clientId=client1|defaultlanguage=fr");
        }

        ProcessorResponseParam Send(string action, string card, string amount, Action<ProcessorRequestParam> fill = null)
        {
            var request = new ProcessorRequestParam
            {
                Action = action, AccountNumber = card, Amount = amount, MessageIdentifier = _fx.NextId(), POSTransNo = "7",
                LocID = "L1", RegID = "R1", Cashier = "K1", CurrencyCode = "CAD", TransTO = "10000",
            };
            // fill runs after the defaults are set, so a test can override any field or read the
            // generated MessageIdentifier.
            if (fill != null)
                fill(request);
            return _fx.Send(_port, request);
        }

        /// <summary>
        /// Ticks modulo 10^10 gives at most ten digits after 55, with leading zeros dropped.
        /// </summary>
        static string NewCard() { return "55" + DateTime.Now.Ticks % 10000000000L; }

        [Fact]
        public void Activate_fund_redeem_their_VIP_forms_and_balance()
        {
            string card = NewCard();
            var activate = Send("33", card, "25.00");
            Assert.Equal("0", activate.ResponseCode);
            Assert.Equal("2500", activate.ApprovedAmount);
            Assert.Equal("2500", activate.CardBalance);
            Assert.Equal("GIFT", activate.CardType);
            Assert.Contains("BALANCE 25.00", activate.TerminalReceipt);
            // Balances in cents: 2500, plus 1000 from 00 makes 3500, plus 100 from 80 makes 3600.
            // Redeem 10 takes 600 to leave 3000, 81 takes 100 to leave 2900, and the query 20
            // reads 2900.
            Assert.Equal("3500", Send("00", card, "10.00").CardBalance);
            Assert.Equal("3600", Send("80", card, "1.00").CardBalance);
            var redeem = Send("10", card, "6.00");
            Assert.Equal("600", redeem.ApprovedAmount);
            Assert.Equal("3000", redeem.CardBalance);
            Assert.Equal("2900", Send("81", card, "1.00").CardBalance);
            Assert.Equal("2900", Send("20", card, "").CardBalance);
        }

        [Fact]
        public void Pre_auth_commit_and_cancel_and_commit_of_a_sale()
        {
            string card = NewCard();
            Send("33", card, "20.00");
            var hold = Send("17", card, "5.00");
            Assert.Equal("1500", hold.CardBalance);
            // The commit names the hold by its AuthCode and leaves the balance at 1500. Cancelling
            // the 2.00 hold with 19 restores the 1500 held before it.
            var commit = Send("18", card, "5.00", r => r.VoidTransID = hold.AuthCode);
            Assert.Equal("0", commit.ResponseCode);
            Assert.Equal("1500", commit.CardBalance);
            var second = Send("17", card, "2.00");
            Assert.Equal("1500", Send("19", card, "", r => r.VoidTransID = second.AuthCode).CardBalance);
            var fund = Send("01", card, "1.00");
            // Action 40 on the fund's AuthCode succeeds once; repeating it answers NOT_FOUND.
            Assert.Equal("0", Send("40", card, "", r => r.VoidTransID = fund.AuthCode).ResponseCode);
            Assert.Equal("NOT_FOUND", Send("40", card, "", r => r.VoidTransID = fund.AuthCode).ResponseCode);
        }

        [Fact]
        public void History_lists_the_card_transactions()
        {
            string card = NewCard();
            Send("33", card, "9.00", r => r.POSTransNo = "41");
            Send("10", card, "1.25", r => r.POSTransNo = "42");
            var history = Send("21", card, "");
            Assert.Equal("0", history.ResponseCode);
            Assert.Equal("775", history.CardBalance);
            // 775 is 900 less 125. transLoc has a trailing space, and the first amount is written
            // as 9, not 9.00.
            Assert.Matches("^<TransHistory><transRec transLoc=\"L1 \" transReg=\"R1\" transNo=\"M[0-9]+\" transCsh=\"K1\" transAmt=\"9\" .*transAmt=\"1.25\" .*</TransHistory>$", history.Verbiage);
        }

        [Fact]
        public void Void_reversal_and_orders_take_the_not_supported_path()
        {
            string card = NewCard();
            var activate = Send("33", card, "5.00");
            Action<ProcessorRequestParam> customer = r => r.Customer = "<Customer><Name>Ann Lee</Name></Customer>";
            // Void, reversal and order actions 90 and 91 all answer FAILED, and the balance stays
            // 500, so none of them moved money.
            foreach (var reply in new[] { Send("30", card, "", r => r.VoidTransID = activate.AuthCode), Send("50", card, "5.00"), Send("90", "", "50.00", customer), Send("91", "", "50.00", customer) })
            {
                Assert.Equal("FAILED", reply.ResponseCode);
                Assert.Equal("System Error - Please try again", reply.Verbiage);
            }
            Assert.Equal("500", Send("20", card, "").CardBalance);
        }

        [Fact]
        public void Whole_cent_amounts_are_taken_as_cents_and_a_refused_history_keeps_its_code()
        {
            string card = NewCard();
            // An amount without a decimal point is taken as cents, so 2500 activates 25.00.
            var activate = Send("33", card, "2500");
            Assert.Equal("2500", activate.ApprovedAmount);
            Assert.Equal("2500", activate.CardBalance);
            // The card number with 62 in front is not activated at the gateway, and the history
            // keeps that code and text.
            var history = Send("21", "62" + card, "");
            Assert.Equal("CARD_NOT_ACTIVATED", history.ResponseCode);
            Assert.Equal("Card not activated", history.Verbiage);
        }

        [Fact]
        public void Gateway_refusals_and_local_checks_come_back_with_their_codes()
        {
            string card = NewCard();
            Send("33", card, "5.00");
            var insufficient = Send("10", card, "9.00");
            Assert.Equal("INSUFFICIENT_FUNDS", insufficient.ResponseCode);
            Assert.Equal("Insufficient funds", insufficient.Verbiage);
            // 1.51 is declined even though the card holds 5.00. The two-digit card 12 is refused
            // locally with 10005.
            Assert.Equal("Declined", Send("10", card, "1.51").Verbiage);
            Assert.Equal("Card already active", Send("33", card, "1.00").Verbiage);
            Assert.Equal("CARD_NOT_ACTIVATED", Send("20", "62" + card, "").ResponseCode);
            Assert.Equal("10005", Send("20", "12", "").ResponseCode);
            Assert.Equal("Unsupported functionality: 77", Send("77", card, "").Verbiage);
        }
    }
}
