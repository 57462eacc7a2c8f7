using System;
using System.Collections.Generic;
using RetailHero.POS.Core.Shared.Contracts.Models;

namespace ca.renvolia.plugins.retailmanagementhero
{
    /// <summary>
    /// The payment extension's entry class: the host hands in its transaction and the tenders to pay
    /// through the service; they are queued on a RenvoliaTransactionController and processed in order
    /// on its worker thread. The events are raised on that thread.
    /// </summary>
    public class RenvoliaRMHPaymentExtensionController
    {
        public static Boolean ENABLE_DEBUG = false;

        /// <summary>Another tender is next: the host prompts the cashier, then calls ContinueWithNextTender or Cancel.</summary>
        public event Action PromptForNextTender;
        public event Action TransactionComplete;
        public event Action TransactionPartialApproval;
        /// <summary>A tender failed; the approved tenders before it were reversed.</summary>
        public event Action<String, ITenderEntry> TransactionFailed;

        private RenvoliaTransactionController _controller;

        static RenvoliaRMHPaymentExtensionController()
        {
            Logger.Init();
        }

        public void ProcessTenders(ITransaction transaction, IEnumerable<ITenderEntry> tenders)
        {
            _controller = new RenvoliaTransactionController(transaction)
            {
                OnPromptForNextTender = () => PromptForNextTender?.Invoke(),
                OnTransactionComplete = () => TransactionComplete?.Invoke(),
                OnTransactionPartialApproval = () => TransactionPartialApproval?.Invoke(),
                OnTransactionFailed = (reason, tenderEntry) => TransactionFailed?.Invoke(reason, tenderEntry)
            };

            foreach (ITenderEntry tender in tenders)
            {
                var holder = new RenvoliaTransactionController.TransactionHolder { TenderEntry = tender };
                holder.Request = RenvoliaTransactionController.GetRenvoliaRequestFromTender(transaction, tender, holder);
                _controller.Transactions.Add(holder);
                _controller.TransactionQueue.Enqueue(holder);
            }

            _controller.ProcessTransactions();
        }

        public void ContinueWithNextTender()
        {
            _controller.IsPaused = false;
        }

        /// <summary>Stops before the remaining tenders.</summary>
        public void Cancel()
        {
            _controller.ContinueProcessing = false;
            _controller.IsPaused = false;
        }

        /// <summary>Called by the host when it unloads the extension: the logger writes what is queued and stops.</summary>
        public static void Shutdown()
        {
            Logger.Shutdown();
        }
    }
}
