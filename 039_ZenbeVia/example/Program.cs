// Example host for plug-in 039: builds a POS transaction with its tenders (the host's models, written here on the
// stand-in contracts) and hands them to the extension's entry class, answering its prompt for the next tender.
// The service is 127.0.0.1:32000 (fixed in the plug-in). Run from out/: mono RetailManagementHeroExample.exe [PT_CR:12.34 PT_DB:5.00 ...]
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ca.renvolia.plugins.retailmanagementhero;
using RetailHero.POS.Core.Shared.Contracts.Models;
using RetailHero.POS.Core.Shared.Enumerations;

namespace RetailManagementHeroExample
{
    public class Tender : ITender
    {
        public string Code { get; set; }
    }

    /// <summary>
    /// Holds one tender line; ToString prints its card, approval and bank fields, showing their
    /// state after Pay.
    /// </summary>
    public class TenderEntry : ITenderEntry
    {
        public ITender Tender { get; set; }
        public decimal Amount { get; set; }
        /// <summary>
        /// Two decimals in the current culture, e.g. 12.3 gives 12.30.
        /// </summary>
        public string AmountText => Amount.ToString("0.00");
        public string BankNumber { get; set; }
        public string AccountHolder { get; set; }
        public string CreditCardApprovalCode { get; set; }
        public string CreditCardNumber { get; set; }
        public string Data { get; set; }
        public string Description { get; set; }
        public int PaymentID { get; set; }
        public bool Swiped { get; set; }
        public bool IsOverTendering { get; set; }
        public decimal DebitSurcharge { get; set; }
        public void ChangeAmount(decimal amount) => Amount = amount;
        public override string ToString() => $"{Tender.Code} {AmountText} bank#={BankNumber} auth={CreditCardApprovalCode} card={CreditCardNumber} holder={AccountHolder}";
    }

    /// <summary>A POS transaction: its total, recall state and tender lines, and the tenders it saved.</summary>
    public class Transaction : ITransaction
    {
        public int TransactionNumber { get; set; }
        public decimal Transaction_Total { get; set; }
        public decimal AccountPayment_Amount { get; set; }
        public RecallType RecallType { get; set; }
        public ITransaction SelectedRecallTransaction { get; set; }
        public List<ITenderEntry> Tenders = new List<ITenderEntry>();
        public List<ITenderEntry> Saved = new List<ITenderEntry>();
        /// <summary>
        /// Returns this transaction's tenders for its own number, otherwise asks the recalled
        /// transaction, and yields an empty sequence when there is no recalled transaction.
        /// </summary>
        public IEnumerable<ITenderEntry> TenderEntry_GetCollectionByTransactionNumber(int transactionNumber) =>
            transactionNumber == TransactionNumber ? Tenders : SelectedRecallTransaction?.TenderEntry_GetCollectionByTransactionNumber(transactionNumber) ?? Enumerable.Empty<ITenderEntry>();
        /// <summary>
        /// The lock serializes additions because the extension processes tenders on its own worker
        /// thread.
        /// </summary>
        public void TenderEntry_Save(ITenderEntry tenderEntry) { lock (Saved) Saved.Add(tenderEntry); }
    }

    public static class Host
    {
        /// <summary>Hands the tenders to the entry class, continues at each prompt, and waits for the end (true = complete).</summary>
        public static bool Pay(Transaction transaction, int timeoutMs, out string failure)
        {
            // Set by whichever of the three ending events fires first; the prompt event does not
            // set it.
            var done = new ManualResetEvent(false);
            bool complete = false;
            string reason = null;
            var extension = new RenvoliaRMHPaymentExtensionController();
            // Continues at once at every prompt, so all tenders run without a cashier.
            extension.PromptForNextTender += () => { Console.WriteLine("Prompt: next tender"); extension.ContinueWithNextTender(); };
            extension.TransactionComplete += () => { complete = true; done.Set(); };
            extension.TransactionPartialApproval += () => { reason = "partial approval"; done.Set(); };
            extension.TransactionFailed += (why, entry) => { reason = why + " (" + entry.Tender.Code + ")"; done.Set(); };
            // The handlers are attached before this call because processing starts on the worker
            // thread inside it.
            extension.ProcessTenders(transaction, transaction.Tenders);
            // After a timeout, Pay returns with complete still false; reason stays null unless an
            // ending event set it.
            done.WaitOne(timeoutMs);
            failure = reason;
            return complete;
        }

        public static void Main(string[] args)
        {
            var transaction = new Transaction { TransactionNumber = 1 };
            // Each argument has the form CODE:amount; with no arguments, two default tenders are
            // used. An argument without a colon throws when p[1] is read.
            foreach (string arg in args.Length > 0 ? args : new[] { "PT_CR:12.34", "PT_DB:5.00" })
            {
                string[] p = arg.Split(':');
                // decimal.Parse uses the current culture, so the amount's decimal separator must
                // match it.
                transaction.Tenders.Add(new TenderEntry { Tender = new Tender { Code = p[0] }, Amount = decimal.Parse(p[1]), Description = p[0] });
            }
            // The total is the sum of the tenders, e.g. 12.34 + 5.00 = 17.34 for the defaults.
            transaction.Transaction_Total = transaction.Tenders.Sum(t => t.Amount);

            // Waits up to 300000 ms, which is five minutes.
            bool complete = Pay(transaction, 300000, out string failure);
            Console.WriteLine(complete ? "Complete" : "Not complete: " + failure);
            foreach (ITenderEntry t in transaction.Tenders) Console.WriteLine("  " + t);
            // Lets the logger write what is queued before the process exits.
            RenvoliaRMHPaymentExtensionController.Shutdown();
        }
    }
}
