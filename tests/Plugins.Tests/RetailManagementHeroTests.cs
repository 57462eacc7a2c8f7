// 039 retailmanagementhero: the tender extension as the host joins it (RetailManagementHeroExample.Host: a transaction with
// tenders handed to RenvoliaRMHPaymentExtensionController) against a peer that answers as the service does.
using System;
using System.Collections.Generic;
using System.Linq;
using ca.renvolia.plugins.retailmanagementhero;
using RetailHero.POS.Core.Shared.Contracts.Models;
using RetailHero.POS.Core.Shared.Enumerations;
using RetailManagementHeroExample;
using Xunit;

namespace Plugins.Tests
{
    /// <summary>
    /// Dispose puts back the static HOST_PORT that Peer changes, so no test leaves a redirected
    /// port behind.
    /// </summary>
    public class RetailManagementHeroTests : IDisposable
    {
        private ServicePeer _peer;

        /// <summary>
        /// Builds transaction 7 with one TenderEntry per (code, amount) pair; each code also serves
        /// as the entry's description.
        /// </summary>
        private static Transaction Sale(decimal total, params (string code, decimal amount)[] tenders)
        {
            var t = new Transaction { TransactionNumber = 7, Transaction_Total = total };
            foreach (var (code, amount) in tenders)
                t.Tenders.Add(new TenderEntry { Tender = new Tender { Code = code }, Amount = amount, Description = code });
            return t;
        }

        private void Peer(Func<Dictionary<string, string>, string> reply)
        {
            _peer = new ServicePeer(reply);
            RenvoliaTransactionController.HOST_PORT = _peer.Port;   // fixed 32000 in the plug-in
        }

        public void Dispose()
        {
            // 32000 is the plug-in's fixed port, restored after each test.
            RenvoliaTransactionController.HOST_PORT = 32000;
            _peer?.Dispose();
        }

        /// <summary>Pays the transaction; on Mono every reply ends the run (see the README: WPF dispatcher).</summary>
        private (bool complete, string failure) Pay(Transaction t)
        {
            // Host.Pay reports whether every tender completed, and gives a failure message when
            // one did not.
            bool complete = Host.Pay(t, 10000, out string failure);
            return (complete, failure);
        }

        [Fact]
        public void Tender_codes_map_to_request_types_of_a_sale()
        {
            Peer(r => ServicePeer.Approved(r));
            // Each pair is a tender code and its expected REQUEST_TYPE; PT_CHECK goes as "00", the
            // same as credit.
            var expected = new[] { ("PT_CR", "00"), ("PT_CRDB", "00"), ("PT_DB", "01"), ("PT_EBT", "15"), ("PT_EBTCASH", "17"), ("PT_EBTFOOD", "16"), ("PT_GIFT", "10"), ("PT_CHECK", "00") };
            foreach (var (code, _) in expected)
                Pay(Sale(12.34m, (code, 12.34m)));

            // Requests arrive in the order the sales were paid, so the types line up with the
            // list.
            Assert.Equal(expected.Select(e => e.Item2), _peer.Requests.Select(r => r["REQUEST_TYPE"]));
            // Every sale is ACTION_TYPE 00, and 12.34 is sent as 1234.
            Assert.All(_peer.Requests, r => Assert.Equal(("00", "1234"), (r["ACTION_TYPE"], r["AMOUNT"])));
            Assert.All(_peer.Requests, r => Assert.False(string.IsNullOrEmpty(r["REQ_TRANS_ID"])));
        }

        [Fact]
        public void Refund_by_negative_total_and_void_of_a_recalled_transaction()
        {
            Peer(r => ServicePeer.Approved(r));
            // A negative total makes a refund: ACTION_TYPE 10 with a positive amount, 500 for
            // -5.00, unlike the Galvatro plug-in, which sends -500.
            Pay(Sale(-5.00m, ("PT_CR", -5.00m)));

            var recalled = Sale(20.00m, ("PT_CR", 20.00m));
            recalled.TransactionNumber = 3;
            ((TenderEntry)recalled.Tenders[0]).BankNumber = "PL00000042";
            var voiding = Sale(-20.00m, ("PT_CR", -20.00m));
            // Recalling a transaction to void it sends ACTION_TYPE 30 for the recalled amount,
            // 2000.
            voiding.RecallType = RecallType.VoidATransaction;
            voiding.SelectedRecallTransaction = recalled;
            Pay(voiding);

            Assert.Equal(("10", "500", ""), (_peer.Requests[0]["ACTION_TYPE"], _peer.Requests[0]["AMOUNT"], _peer.Requests[0]["TRANS_ID_TO_VOID"]));
            Assert.Equal(("30", "2000", "PL00000042"), (_peer.Requests[1]["ACTION_TYPE"], _peer.Requests[1]["AMOUNT"], _peer.Requests[1]["TRANS_ID_TO_VOID"]));
        }

        [Fact]
        public void A_refused_tender_fails_the_transaction_and_stops_the_queue()
        {
            Peer(ServicePeer.NotLicensed);   // a fresh installation refuses credit requests
            var t = Sale(17.34m, ("PT_CR", 12.34m), ("PT_DB", 5.00m));

            var (complete, failure) = Pay(t);

            Assert.False(complete);
            Assert.EndsWith("(PT_CR)", failure);          // reported with the tender that failed
            Assert.Single(_peer.Requests);                 // the next tender is not sent
            // Neither tender gets a BankNumber, so nothing is marked as approved.
            Assert.All(t.Tenders, e => Assert.True(string.IsNullOrEmpty(e.BankNumber)));
        }

        [Fact]
        public void Reversal_voids_each_approved_tender_by_its_service_id()
        {
            Peer(r => ServicePeer.Approved(r));
            var t = Sale(17.34m, ("PT_CR", 12.34m), ("PT_DB", 5.00m));
            // The holders are filled in by hand, without contacting the peer. Code "0" stands for
            // an approved tender and "2" for one that was not approved.
            var controller = new RenvoliaTransactionController(t);
            foreach (var (entry, code) in t.Tenders.Zip(new[] { "0", "2" }, (e, c) => (e, c)))
            {
                var holder = new RenvoliaTransactionController.TransactionHolder { TenderEntry = entry };
                holder.Request = RenvoliaTransactionController.GetRenvoliaRequestFromTender(t, entry, holder);
                // The reversal's REQ_TRANS_ID is this id with "V" appended, giving "POS0V".
                holder.Request.POSTransId = "POS" + code;
                holder.Response.TransRespCode = code;
                holder.Response.PAYLinqTransId = "PL" + code;
                controller.Transactions.Add(holder);
            }

            // Sends one void per approved holder, using its PAYLinqTransId and the tender's own
            // amount: PL0 for 12.34, sent as 1234.
            controller.ReverseAllCurrentTransactions();

            var reversal = _peer.Requests.Single();       // only the approved tender
            Assert.Equal(("30", "PL0", "POS0V", "1234"), (reversal["ACTION_TYPE"], reversal["TRANS_ID_TO_VOID"], reversal["REQ_TRANS_ID"], reversal["AMOUNT"]));
        }
    }
}
