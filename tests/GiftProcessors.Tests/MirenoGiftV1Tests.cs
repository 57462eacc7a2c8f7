/*
 * Runs gift processor MirenoGiftV1 against the card web service started by GiftFixture. It checks
 * balances in cents, error codes, the timeout reply and fallback to a backup host. Each action
 * names its original in a different field: VoidTransID for void 30, POSTransNoOriginal for
 * reversal 50 and order commit 91, and PreAuthReference for the pre-auth commit and cancel. Action
 * 40 reuses the original MessageIdentifier. Tests capture these ids through the fill callback, and
 * each balance test uses a fresh card, since service and processor are shared.
 */
using System;
using System.Diagnostics;
using Xunit;
using ZenbeVia;

namespace GiftProcessors.Tests
{
    /// <summary>
    /// Processor 041 (MirenoGiftV1) started as the service starts it ("port|host|hostport|backup|prefix|..."),
    /// against the card web service stand-in (stubs/cardservice, WCF BasicHttpBinding).
    /// </summary>
    [Collection("gift")]
    public class MirenoGiftV1Tests
    {
        readonly GiftFixture _fx;
        readonly int _port;
        /// <summary>
        /// xUnit makes a new instance per test, so POSTransNo restarts at 1 in each test and rises
        /// by one per request.
        /// </summary>
        int _posTransNo = 1;

        public MirenoGiftV1Tests(GiftFixture fx)
        {
            _fx = fx;
            _port = fx.Start("MirenoGiftV1", "127.0.0.1|" + fx.CardServicePort + "||62|FALSE|FALSE|||0||FALSE|FALSE|0");
        }

        ProcessorResponseParam Send(string action, string card, string amount, Action<ProcessorRequestParam> fill = null, int? port = null)
        {
            var request = new ProcessorRequestParam
            {
                Action = action, AccountNumber = card, Amount = amount, MessageIdentifier = _fx.NextId(), POSTransNo = (_posTransNo++).ToString(),
                ClientRegisterID = "C1", LocID = "L1", RegID = "R1", Cashier = "K1", CurrencyCode = "CAD", TransTO = "10000",
            };
            if (fill != null)
                fill(request);
            // port lets the backup test address its second processor process; otherwise the shared
            // one is used.
            return _fx.Send(port ?? _port, request);
        }

        static string NewCard() { return "77" + DateTime.Now.Ticks % 10000000000L; }

        [Fact]
        public void Fund_redeem_and_their_VIP_forms_keep_the_balance()
        {
            string card = NewCard();
            var fund = Send("00", card, "25.00");
            Assert.Equal("0", fund.ResponseCode);
            Assert.Equal("2500", fund.ApprovedAmount);
            Assert.Equal("2500", fund.CardBalance);
            Assert.Equal("PTREEGC", fund.CardType);
            // 2500 plus 1000 through 80 makes 3500, a 500 redeem leaves 3000, and 200 through 81
            // leaves 2800.
            Assert.Equal("3500", Send("80", card, "10.00").CardBalance);
            var redeem = Send("10", card, "5.00");
            Assert.Equal("500", redeem.ApprovedAmount);
            Assert.Equal("3000", redeem.CardBalance);
            Assert.Equal("2800", Send("81", card, "2.00").CardBalance);
            var balance = Send("20", card, "");
            Assert.Equal("0", balance.ResponseCode);
            Assert.Equal("2800", balance.CardBalance);
            Assert.Equal(5, balance.VIPRewardPercentage);
            Assert.Equal(1, balance.CardStatus);
        }

        [Fact]
        public void Void_and_reversal_undo_the_original_once()
        {
            string card = NewCard();
            Send("00", card, "20.00");
            string redeemId = null, fundId = null;
            Send("10", card, "8.00", r => redeemId = r.MessageIdentifier);
            // The 800 redeem takes 2000 down to 1200 and the void restores 2000. A second void of
            // the same id answers 70.
            Assert.Equal("2000", Send("30", card, "", r => r.VoidTransID = redeemId).CardBalance);
            var again = Send("30", card, "", r => r.VoidTransID = redeemId);
            Assert.Equal("70", again.ResponseCode);
            Send("01", card, "4.00", r => fundId = r.MessageIdentifier);
            // Reversing the 4.00 fund through POSTransNoOriginal leaves 2000, so the fund was
            // taken back.
            Assert.Equal("0", Send("50", card, "4.00", r => r.POSTransNoOriginal = fundId).ResponseCode);
            Assert.Equal("2000", Send("20", card, "").CardBalance);
        }

        [Fact]
        public void Pre_auth_holds_until_commit_or_cancel()
        {
            string card = NewCard();
            Send("00", card, "20.00");
            string auth = null, auth2 = null, cancelId = null;
            Assert.Equal("1400", Send("17", card, "6.00", r => auth = r.MessageIdentifier).CardBalance);
            // A 6.00 hold leaves 1400, and committing only 4.00 frees the rest, giving 1600. The
            // 3.00 hold is cancelled back to 1600, and the cancel returns its own id as AuthCode.
            // A repeat cancel answers 70.
            var commit = Send("18", card, "4.00", r => r.PreAuthReference = auth);
            Assert.Equal("0", commit.ResponseCode);
            Assert.Equal("1600", commit.CardBalance);
            Send("17", card, "3.00", r => auth2 = r.MessageIdentifier);
            var cancel = Send("19", card, "3.00", r => { r.PreAuthReference = auth2; cancelId = r.MessageIdentifier; });
            Assert.Equal("1600", cancel.CardBalance);
            Assert.Equal(cancelId, cancel.AuthCode);
            Assert.Equal("70", Send("19", card, "3.00", r => r.PreAuthReference = auth2).ResponseCode);
        }

        [Fact]
        public void Commit_and_history_name_the_card_transactions()
        {
            string card = NewCard();
            string fundId = null;
            Send("00", card, "9.00", r => fundId = r.MessageIdentifier);
            // Reusing the fund's id makes 40 match that fund; with a fresh id nothing matches,
            // which gives 70.
            Assert.Equal("0", Send("40", card, "", r => r.MessageIdentifier = fundId).ResponseCode);
            Assert.Equal("70", Send("40", card, "").ResponseCode);
            var history = Send("21", card, "");
            Assert.Equal("900", history.CardBalance);
            Assert.StartsWith("<TransHistory><transRec transNo=\"" + fundId + "\" transType=\"Fund\" transAmt=\"9.00\"", history.Verbiage);
        }

        [Fact]
        public void Gift_card_order_is_created_then_committed_once()
        {
            string orderId = null;
            Action<ProcessorRequestParam> customer = r => r.Customer = "<Customer><Name>Ann Lee</Name><City>Ottawa</City></Customer>";
            // Orders take no card but a Customer block. The commit names the order by its id, and
            // a second commit answers 70.
            var create = Send("90", "", "50.00", r => { customer(r); orderId = r.MessageIdentifier; });
            Assert.Equal("0", create.ResponseCode);
            Assert.Equal("5000", create.ApprovedAmount);
            Action<ProcessorRequestParam> commit = r => { customer(r); r.POSTransNoOriginal = orderId; };
            Assert.Equal("0", Send("91", "", "50.00", commit).ResponseCode);
            Assert.Equal("70", Send("91", "", "50.00", commit).ResponseCode);
        }

        [Fact]
        public void Service_errors_and_local_checks_come_back_with_their_codes()
        {
            string card = NewCard();
            Send("00", card, "5.00");
            // Insufficient funds is 12 here, against Givex's 9. Card 7 is refused locally with
            // 10005.
            Assert.Equal("12", Send("10", card, "9.00").ResponseCode);
            Assert.Equal("5", Send("10", card, "1.51").ResponseCode);
            Assert.Equal("10005", Send("00", "7", "1.00").ResponseCode);
            Assert.Equal("-1", Send("77", card, "").ResponseCode);
            // A card starting with the conversion prefix goes out as "00" + card; the reply text hides the prefix again.
            var converted = Send("10", "6299" + card, "1.00");
            Assert.Equal("10", converted.ResponseCode);
            Assert.Equal("Card 6299" + card + " is not active", converted.Verbiage);
        }

        [Fact]
        public void A_service_slower_than_TransTO_answers_minus_2()
        {
            string card = NewCard();
            Send("00", card, "5.00");
            var watch = Stopwatch.StartNew();
            // Unlike Givex, the timeout here comes back as -2 with its own text in under 2900 ms.
            var late = Send("10", card, "1.98", r => r.TransTO = "1000");
            Assert.True(watch.ElapsedMilliseconds < 2900, "waited " + watch.ElapsedMilliseconds);
            Assert.Equal("-2", late.ResponseCode);
            Assert.Equal("Transaction request timed out", late.Verbiage);
        }

        [Fact]
        public void The_backup_host_is_used_when_the_first_does_not_resolve()
        {
            // nohost.invalid cannot resolve, so the processor must use the backup host 127.0.0.1.
            // The key 041-backup starts a second process instead of reusing the cached one.
            int port = _fx.Start("MirenoGiftV1", "nohost.invalid|" + _fx.CardServicePort + "|127.0.0.1||FALSE|FALSE|||0||FALSE|FALSE|0", "041-backup");
            var fund = Send("00", NewCard(), "3.00", port: port);
            Assert.Equal("0", fund.ResponseCode);
            Assert.Equal("300", fund.CardBalance);
        }
    }
}
