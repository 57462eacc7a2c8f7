/*
 * Tests the gift-card queue of location 1, register 1 through requests on the service connection.
 * Purchases or redemptions are queued with ISQUEUED, then queried, modified and cancelled through
 * request type 98 actions, and credit sales are checked against what is queued. Before each fact,
 * terminal T1 is pointed at the TerminalFixture's port. After each fact, the queue is emptied and
 * unacknowledged responses are marked acknowledged, so every fact starts with an empty queue.
 */
using System;
using System.Net;
using BeldeTra;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>The gift-card queue of a location/register over the POS port (the queue is not behind the licence check).</summary>
    [Collection("service")]
    public class GiftQueueTests : IClassFixture<TerminalFixture>, IDisposable
    {
        readonly ServiceFixture service;

        public GiftQueueTests(ServiceFixture fixture, TerminalFixture terminal)
        {
            service = fixture;
            // Runs before each fact, since xUnit builds a new class instance for every fact.
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
        }

        public void Dispose()
        {
            // Empties the register's queue so one fact's leftovers cannot refuse the next fact's
            // purchase as another queued transaction.
            TransactionQueueController.RemoveAllQueuedTransactions("1", "1");
            DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
        }

        string Send(string requestType, string actionType, string extra)
        {
            // Each send takes a new transaction number from Driver, so repeated sends are separate
            // transactions.
            return service.Send(Driver.Trans(requestType, actionType, extra, Driver.NextTransNo()));
        }

        static string Queued(string card, int amount, string action = "00")
        {
            // Amount is in cents; ISQUEUED true makes the purchase or redemption wait in the
            // queue.
            return "<PROVIDER>PTREE</PROVIDER><CARD_NO>" + card + "</CARD_NO><AMOUNT>" + amount + "</AMOUNT><ISQUEUED>true</ISQUEUED>";
        }

        [Fact]
        public void PurchasesAreQueuedQueriedModifiedAndCancelled()
        {
            Assert.Equal("Transaction has been queued", Driver.Tag(Send("10", "00", Queued("0062000001", 2500)), "TransRespMsg"));
            Assert.Equal("0", Driver.Tag(Send("10", "00", Queued("0062000002", 1000)), "TransRespCode"));

            string pending = WebUtility.HtmlDecode(Driver.Tag(Send("98", "76", ""), "TransRespMsg"));
            Assert.Contains("<CardNumber>0062000001</CardNumber>", pending);
            Assert.Contains("<CardNumber>0062000002</CardNumber>", pending);
            // Queued total is 2500 + 1000 = 3500.
            Assert.Equal(3500, TransactionQueueController.GetQueuedGiftCardPurchases("1", "1").TotalValueOfAllCards);

            Assert.Equal("Gift Card 0062000002 updated for Location 1, Register 1", Driver.Tag(Send("98", "74", "<CARD_NO>0062000002</CARD_NO><AMOUNT>1500</AMOUNT>"), "TransRespMsg"));
            // Changing the second card to 1500 gives 2500 + 1500 = 4000.
            Assert.Equal(4000, TransactionQueueController.GetQueuedGiftCardPurchases("1", "1").TotalValueOfAllCards);

            Assert.Equal("Gift Card removed from queue", Driver.Tag(Send("98", "73", "<CARD_NO>0062000001</CARD_NO><AMOUNT>2500</AMOUNT>"), "TransRespMsg"));
            // Removing the first card leaves only the 1500.
            Assert.Equal(1500, TransactionQueueController.GetQueuedGiftCardPurchases("1", "1").TotalValueOfAllCards);

            // Action 72 cancels all queued purchases of the register at once.
            Assert.Equal("Pending Gift Card Transaction(s) cancelled", Driver.Tag(Send("98", "72", ""), "TransRespMsg"));
            Assert.False(TransactionQueueController.HasQueuedGiftCardPurchase("1", "1"));
        }

        [Fact]
        public void RedemptionIsQueuedAloneAndCancelled()
        {
            Assert.Equal("0", Driver.Tag(Send("10", "10", Queued("0062000003", 700)), "TransRespCode"));
            Assert.Contains("0062000003", WebUtility.HtmlDecode(Driver.Tag(Send("98", "75", ""), "TransRespMsg")));
            // a purchase cannot join a queued redemption
            string refused = Send("10", "00", Queued("0062000004", 700));
            Assert.Equal("Gift Card Purchase cannot be queued with existing transactions", Driver.Tag(refused, "TransRespMsg"));
            // Action 77 cancels queued redemptions, as 72 does purchases.
            Assert.Equal("Pending Gift Card Redemption(s) cancelled", Driver.Tag(Send("98", "77", ""), "TransRespMsg"));
            Assert.False(TransactionQueueController.HasQueuedGiftCardRedemption("1", "1"));
        }

        [Fact]
        public void PtreeCardRulesOfTheQueue()
        {
            // A card starting with 1 is refused as preloaded, one starting with 0 is queued, and
            // the next card is then refused because a transaction is already queued.
            Assert.Equal("Preloaded Gift Cards cannot be activated at POS", Driver.Tag(Send("10", "00", Queued("1062000005", 500)), "TransRespMsg"));
            Assert.Equal("0", Driver.Tag(Send("10", "00", Queued("0062000006", 500)), "TransRespCode"));
            Assert.Equal("Another transaction is currently queued", Driver.Tag(Send("10", "00", Queued("1262000007", 500)), "TransRespMsg"));
        }

        [Fact]
        public void CreditSaleBelowTheQueuedPurchasesIsRefused()
        {
            Send("10", "00", Queued("0062000008", 5000));
            // A 4000 sale is below the 5000 queued, so it gets code 11 and no credit request is
            // made, leaving CrDb.Request null.
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>4000</AMOUNT>");
            Assert.Equal("11", sale.Tag("TransRespCode"));
            Assert.StartsWith("Register 1 has 1 pending Gift Card transaction(s)", sale.Tag("TransRespMsg"));
            Assert.Null(sale.CrDb.Request);
        }
    
        [Fact]
        public void CreditSaleCoveringTheQueueReplaysThePurchasesThroughTheService()
        {
            Send("10", "00", Queued("0062000009", 2000));
            // The 2500 sale covers the 2000 queued, so the purchase is replayed.
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>2500</AMOUNT>");
            // replayed as a gift request of its own: on a fresh installation the Gift licence refuses it, the sale is
            // voided again and the purchases stay queued
            Assert.Equal("11", sale.Tag("TransRespCode"));
            Assert.Equal("Gift Card purchase failed.  An error was encountered processing Gift Card(s) 0062000009", sale.Tag("TransRespMsg"));
            Assert.True(TransactionQueueController.HasQueuedGiftCardPurchase("1", "1"));
            // The failed replay is stored in tblResponseFail with code 2 for that card's gift
            // request.
            Assert.Equal("2", ServiceFixture.Scalar("SELECT f.[resp_code] FROM [tblResponseFail] f JOIN [tblRequest] r ON f.[payl_trans_id] = r.[payl_trans_id] WHERE r.[request_type]='10' AND r.[card_no]='0062000009'"));
        }
    }
}
