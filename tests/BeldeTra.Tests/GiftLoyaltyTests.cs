using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using BeldeTra;
using ca.renvolia.SynoRex;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>
    /// The plainest gift configuration: platforms PTREE and RALNEFEN (orders) served by processor 041 (MirenoGiftV1),
    /// which the service launches, against the card service stand-in.
    /// </summary>
    public sealed class GiftPlatformFixture : IDisposable
    {
        public readonly StandInProcess CardService = new StandInProcess("cardservice", port => port.ToString());
        /// <summary>
        /// Loopback port chosen free in Configure and stored as both platforms' platform_port; the
        /// launched processor must listen on it.
        /// </summary>
        public int ProcessorPort;

        public GiftPlatformFixture()
        {
            // If configuring fails partway, Dispose undoes what was already done before
            // rethrowing, because an instance whose constructor throws is never handed out and so
            // never disposed.
            try
            {
                Configure();
            }
            catch
            {
                Dispose();
                throw;
            }
        }

        void Configure()
        {
            // Binding port 0 lets the OS pick a free port, which is read and released at once.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            ProcessorPort = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // Both rows share the processor file, the platform port and the card-service port;
            // only PTREE's processor is launched below, and RALNEFEN has no launch of its own.
            foreach (string code in new[] { "PTREE", "RALNEFEN" })
            {
                DBServer.ExecuteNonQuery("INSERT INTO tblPlatform (platform_code, platform_name, file_name, platform_port, tablepay_port, platform_available, platform_enable, allow_credit, allow_debit, allow_cashback, merchant_id, company_id, auth_key, host_server, host_port, host_backup, host_user, host_password, client_id, conversion_no, manual_entry, prompt_for_tip, telephone_mail_order, tablepay_host_locale) VALUES (@code, @code, 'MirenoGiftV1', @port, 0, 4, 4, 0, 0, 0, '', '', '', '127.0.0.1', @hostPort, '', '', '', 'C1', '6299', 0, 0, 0, 0)",
                    new[] { new SqlParameter("@code", code), new SqlParameter("@port", ProcessorPort), new SqlParameter("@hostPort", CardService.Port) });
            }
            // Rebuilds GlobalParams.Platforms from tblPlatform so the new rows can be looked up by
            // code just below.
            PAYLinqSvc.LoadPlatforms();
            // launched as the service launches each platform's processor at its start
            GlobalParams.LaunchProviderProcessor(GlobalParams.Platforms["PTREE"]);
            // Polls for up to 15000 ms until a TCP connect to the processor port succeeds; a
            // refused connect counts as not listening yet.
            Assert.True(ServiceFixture.WaitFor(() =>
            {
                try { using (new TcpClient("127.0.0.1", ProcessorPort)) return true; }
                catch (SocketException) { return false; }
            }, 15000), "processor 041 listens on its platform port");
        }

        public void Dispose()
        {
            CardService.Dispose();
            DBServer.ExecuteNonQuery("DELETE FROM tblPlatform WHERE platform_code IN ('PTREE', 'RALNEFEN')");
            PAYLinqSvc.LoadPlatforms();
            string processor = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirenoGiftV1.exe");
            // Only numeric /proc entries are processes; ones that exit or cannot be read meanwhile
            // are skipped by the empty catch.
            foreach (string dir in Directory.GetDirectories("/proc").Where(d => char.IsDigit(Path.GetFileName(d)[0])))
            {
                try
                {
                    if (File.ReadAllText(Path.Combine(dir, "cmdline")).Contains(processor)) Process.GetProcessById(int.Parse(Path.GetFileName(dir))).Kill();
                }
                catch (Exception) { }
            }
        }
    }

    /// <summary>Gift card (10, 25) and loyalty (20) jobs behind the Gift/Loyalty check, through the launched processor 041.</summary>
    [Collection("service")]
    public class GiftLoyaltyTests : IClassFixture<GiftPlatformFixture>, IDisposable
    {
        readonly ServiceFixture service;

        /// <summary>
        /// The gift fixture is requested only so xUnit builds it, and launches the processor,
        /// before the facts run.
        /// </summary>
        public GiftLoyaltyTests(ServiceFixture fixture, GiftPlatformFixture gift)
        {
            service = fixture;
        }

        public void Dispose()
        {
            // Marks every response still at acked=0 as acknowledged, so no fact leaves
            // unacknowledged rows behind.
            DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
        }

        /// <summary>
        /// Seed from the clock: Ticks/10000 is milliseconds, kept modulo 1000000, so each run
        /// starts the counter at a different value.
        /// </summary>
        static int cards = (int)(DateTime.Now.Ticks / 10000 % 1000000);
        /// <summary>
        /// Interlocked.Increment gives distinct values even from parallel threads; "D8" pads to
        /// eight digits, so 123457 becomes "7700123457".
        /// </summary>
        static string NewCard() => "77" + System.Threading.Interlocked.Increment(ref cards).ToString("D8");

        /// <summary>
        /// Request type 10 on platform PTREE; extra appends further tags such as AMOUNT or the id
        /// to void.
        /// </summary>
        static Driven Gift(string action, string card, string extra = "") => Driver.GiftLoyal("10", action, "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO>" + extra);

        [Fact]
        public void GiftCardIsActivatedToppedUpRedeemedAndReportsItsBalance()
        {
            string card = NewCard();
            Driven activate = Gift("00", card, "<AMOUNT>2500</AMOUNT>");
            Assert.Equal("0", activate.Tag("TransRespCode"));
            Assert.Equal("2500", activate.Tag("CardBalance"));
            Assert.Equal("GIFT CARD", activate.Tag("CardTypeUsed"));
            Assert.False(string.IsNullOrWhiteSpace(activate.Response.recpt_customer));
            // The response row the service stored for this request carries the same code 0 as the
            // reply.
            Assert.Equal("0", ServiceFixture.Scalar("SELECT [resp_code] FROM [tblResponse] WHERE [payl_trans_id]='" + activate.Request.payl_trans_id + "'"));

            // Amounts are cents: activation 2500 plus top-up 1000 gives 3500, redeeming 500 leaves
            // 3000, and the balance inquiry (20) reports the same.
            Assert.Equal("3500", Gift("01", card, "<AMOUNT>1000</AMOUNT>").Tag("CardBalance"));
            Driven redeem = Gift("10", card, "<AMOUNT>500</AMOUNT>");
            Assert.Equal("500", redeem.Tag("ProcessedAmount"));
            Assert.Equal("3000", redeem.Tag("CardBalance"));
            Assert.Equal("3000", Gift("20", card).Tag("CardBalance"));
            // The history comes HTML-encoded inside TransRespMsg; decoded, it must start with the
            // redemption, its amount written as 5.00 rather than cents.
            string history = WebUtility.HtmlDecode(Gift("21", card).Tag("TransRespMsg"));
            Assert.StartsWith("<TransHistory><transRec transNo=\"" + redeem.Request.payl_trans_id + "\" transType=\"Redeem\" transAmt=\"5.00\"", history);
        }
    
        [Fact]
        public void VoidUndoesAnUnacknowledgedRedemptionOnceForItsOwnAmount()
        {
            string card = NewCard();
            Gift("00", card, "<AMOUNT>2000</AMOUNT>");
            Driven redeem = Gift("10", card, "<AMOUNT>800</AMOUNT>");
            string id = redeem.Request.payl_trans_id;
            // A void whose amount (700) differs from the redeemed 800 is refused with code 15, and
            // the redemption can still be voided afterwards.
            Assert.Equal("15", Gift("30", card, "<AMOUNT>700</AMOUNT><TRANS_ID_TO_VOID>" + id + "</TRANS_ID_TO_VOID>").Tag("TransRespCode"));

            Driven voided = Gift("30", card, "<AMOUNT>800</AMOUNT><TRANS_ID_TO_VOID>" + id + "</TRANS_ID_TO_VOID>");
            Assert.Equal("0", voided.Tag("TransRespCode"));
            Assert.Equal("2000", voided.Tag("CardBalance"));
            Assert.Equal(5, Convert.ToInt32(ServiceFixture.Scalar("SELECT [acked] FROM [tblResponse] WHERE [payl_trans_id]='" + id + "'")));   // complete
            // A second void of the same id must fail, and the balance confirms the 800 came back
            // only once: 2000 − 800 + 800 = 2000.
            Driven again = Gift("30", card, "<AMOUNT>800</AMOUNT><TRANS_ID_TO_VOID>" + id + "</TRANS_ID_TO_VOID>");
            Assert.NotEqual("0", again.Tag("TransRespCode"));
            Assert.Equal("2000", Gift("20", card).Tag("CardBalance"));
        }

        [Fact]
        public void ReversalUndoesATopUp()
        {
            string card = NewCard();
            Gift("00", card, "<AMOUNT>1000</AMOUNT>");
            Driven topUp = Gift("01", card, "<AMOUNT>400</AMOUNT>");
            // The reversal (50) names the top-up by its payl_trans_id; undoing the 400 returns the
            // card to its original 1000.
            Driven reversal = Gift("50", card, "<ORIGINAL_TRANS_ID>" + topUp.Request.payl_trans_id + "</ORIGINAL_TRANS_ID>");
            Assert.Equal("0", reversal.Tag("TransRespCode"));
            Assert.Equal("1000", Gift("20", card).Tag("CardBalance"));
        }

        [Fact]
        public void PreAuthorisationHoldsUntilItsCommitOrCancel()
        {
            string card = NewCard();
            Gift("00", card, "<AMOUNT>2000</AMOUNT>");
            // A 600 hold already lowers the reported balance: 2000 − 600 = 1400.
            Driven hold = Gift("17", card, "<AMOUNT>600</AMOUNT>");
            Assert.Equal("1400", hold.Tag("CardBalance"));
            // Committing 400 against the 600 hold releases the other 200: 1400 + 200 = 1600.
            Driven commit = Gift("18", card, "<AMOUNT>400</AMOUNT><PREAUTHREFERENCE>" + hold.Request.payl_trans_id + "</PREAUTHREFERENCE>");
            Assert.Equal("0", commit.Tag("TransRespCode"));
            Assert.Equal("1600", commit.Tag("CardBalance"));
            Driven hold2 = Gift("17", card, "<AMOUNT>300</AMOUNT>");
            // A 300 hold that is then cancelled (19) brings the balance back to 1600.
            Assert.Equal("1600", Gift("19", card, "<AMOUNT>300</AMOUNT><PREAUTHREFERENCE>" + hold2.Request.payl_trans_id + "</PREAUTHREFERENCE>").Tag("CardBalance"));
        }

        [Fact]
        public void LoyaltyFundsAndRedeemsAndNeedsACard()
        {
            string card = NewCard();
            // Loyalty uses request type 20: action 80 funds 1200, action 81 redeems 300, leaving
            // 900.
            Driven fund = Driver.GiftLoyal("20", "80", "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO><AMOUNT>1200</AMOUNT>");
            Assert.Equal("0", fund.Tag("TransRespCode"));
            Assert.Equal("1200", fund.Tag("CardBalance"));
            Assert.Equal("900", Driver.GiftLoyal("20", "81", "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO><AMOUNT>300</AMOUNT>").Tag("CardBalance"));
            // Without CARD_NO the loyalty request is refused with code 7.
            Assert.Equal("7", Driver.GiftLoyal("20", "80", "<PROVIDER>PTREE</PROVIDER><AMOUNT>300</AMOUNT>").Tag("TransRespCode"));
        }

        [Fact]
        public void VipCardEarnsItsRewardPercentageOfTheSale()
        {
            // Swaps the "77" prefix for "29" and keeps the unique eight digits; the reward request
            // below accepts this card, while a 77 card is refused.
            string card = "29" + NewCard().Substring(2);
            Driver.GiftLoyal("20", "80", "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO><AMOUNT>1000</AMOUNT>");
            // request type 25: 5 % (the card's reward percentage) of 50.00 is funded
            Driven reward = Driver.GiftLoyal("25", "80", "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO><AMOUNT>5000</AMOUNT>");
            Assert.Equal("0", reward.Tag("TransRespCode"));
            // 5000 × 5 % = 250 processed, added to the 1000 funded above, gives 1250.
            Assert.Equal("250", reward.Tag("ProcessedAmount"));
            Assert.Equal("1250", reward.Tag("CardBalance"));

            Driven notVip = Driver.GiftLoyal("25", "80", "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + NewCard() + "</CARD_NO><AMOUNT>5000</AMOUNT>");
            Assert.Equal("Card Number entered is not a VIP Rewards Card", notVip.Tag("TransRespMsg"));
        }

        [Fact]
        public void GiftCardOrderIsCreatedAndCommittedOnce()
        {
            const string customer = "<CUSTOMER><Name>Ann Lee</Name><City>Ottawa</City></CUSTOMER>";
            // Card number ORDER with action 90 creates an order; PROVIDER says PTREE, yet the
            // stored request names RALNEFEN.
            Driven create = Driver.GiftLoyal("20", "90", "<PROVIDER>PTREE</PROVIDER><CARD_NO>ORDER</CARD_NO><AMOUNT>5000</AMOUNT>" + customer);
            Assert.Equal("0", create.Tag("TransRespCode"));
            Assert.Equal("RALNEFEN", create.Request.provider);
            string commit = "<PROVIDER>PTREE</PROVIDER><CARD_NO>ORDER</CARD_NO><AMOUNT>5000</AMOUNT><ORIGINAL_TRANS_ID>" + create.Request.payl_trans_id + "</ORIGINAL_TRANS_ID>" + customer;
            Assert.Equal("0", Driver.GiftLoyal("20", "91", commit).Tag("TransRespCode"));
            // Sending the identical commit (91) a second time with the same original id must fail,
            // so an order commits only once.
            Assert.NotEqual("0", Driver.GiftLoyal("20", "91", commit).Tag("TransRespCode"));
        }

        [Fact]
        public void AcknowledgingAGiftTransactionCommitsItAtTheProcessor()
        {
            string card = NewCard();
            Driven activate = Gift("00", card, "<AMOUNT>900</AMOUNT>");
            // Action 40 with REQ_TRANS_ID acknowledges the activation directly over the service
            // connection, not through Driver.
            string ack = service.Send("<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>" + activate.Request.payl_trans_id + "</REQ_TRANS_ID></TRANS>");
            Assert.Equal("0", Driver.Tag(ack, "TransRespCode"));
            Assert.Equal(1, Convert.ToInt32(ServiceFixture.Scalar("SELECT [acked] FROM [tblResponse] WHERE [payl_trans_id]='" + activate.Request.payl_trans_id + "'")));
            // an acknowledged transaction is no longer voided at the processor
            Driven voided = Gift("30", card, "<AMOUNT>900</AMOUNT><TRANS_ID_TO_VOID>" + activate.Request.payl_trans_id + "</TRANS_ID_TO_VOID>");
            // The void still answers code 0, yet the balance stays at the activated 900.
            Assert.Equal("0", voided.Tag("TransRespCode"));
            Assert.Equal("900", Gift("20", card).Tag("CardBalance"));
        }

        [Fact]
        public void GiftCanadaPlatformTakesEveryGiftRequestAndAnUnknownProviderIsRefused()
        {
            // A provider that has no platform row gets code 6.
            Assert.Equal("6", Driver.GiftLoyal("10", "20", "<PROVIDER>NOSUCH</PROVIDER><CARD_NO>" + NewCard() + "</CARD_NO>").Tag("TransRespCode"));

            // a GIFT-CAN platform is chosen before the request's own provider
            TcpListener giftCan = new TcpListener(IPAddress.Any, 0);
            // A bare listener stands in for the GIFT-CAN platform; it only accepts and closes, so
            // the request sent there cannot succeed.
            giftCan.Start();
            // GlobalParams.Platforms is shared service state; the original dictionary is kept and
            // restored in finally so later facts see the usual platforms.
            var platforms = GlobalParams.Platforms;
            try
            {
                // A case-insensitive copy, so adding GIFT-CAN leaves the original dictionary
                // untouched.
                var withGiftCan = new System.Collections.Generic.Dictionary<string, RenvoliaPlatform>(platforms, StringComparer.OrdinalIgnoreCase);
                withGiftCan["GIFT-CAN"] = new RenvoliaPlatform { ID = "GIFT-CAN", FileName = "", PlatformPort = ((IPEndPoint)giftCan.LocalEndpoint).Port };
                GlobalParams.Platforms = withGiftCan;
                // Completes with true once one connection arrives; the 5000 ms wait below proves
                // the request was routed to GIFT-CAN.
                var reached = giftCan.AcceptTcpClientAsync().ContinueWith(t => { t.Result.Close(); return true; });
                Driven balance = Gift("20", NewCard());
                Assert.True(reached.Wait(5000), "the request went to the GIFT-CAN platform's port");
                Assert.NotEqual("0", balance.Tag("TransRespCode"));
            }
            finally
            {
                GlobalParams.Platforms = platforms;
                giftCan.Stop();
            }
        }
    }
}
