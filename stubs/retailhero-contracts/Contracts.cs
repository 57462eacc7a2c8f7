// Stand-in for the Retail Management Hero POS contracts (RetailHero.POS.Core.Shared.Contracts), which can't be had.
// Only the members that plug-in 039 (ca.renvolia.plugins.retailmanagementhero) reads and writes: the POS transaction,
// its tender entries and the recall type. No rule of its own: the host (039's example, the tests) implements them.
using System.Collections.Generic;

namespace RetailHero.POS.Core.Shared.Enumerations
{
    /// <summary>Why a transaction was recalled; VoidATransaction voids the recalled one.</summary>
    public enum RecallType
    {
        None,
        VoidATransaction
    }
}

namespace RetailHero.POS.Core.Shared.Contracts.Models
{
    using RetailHero.POS.Core.Shared.Enumerations;

    /// <summary>A tender type of the POS (its code, e.g. PT_CR, PT_DB, PT_GIFT).</summary>
    public interface ITender
    {
        string Code { get; }
    }

    /// <summary>One tender line of a transaction.</summary>
    public interface ITenderEntry
    {
        ITender Tender { get; }
        decimal Amount { get; }
        string AmountText { get; }
        string BankNumber { get; set; }
        string AccountHolder { get; set; }
        string CreditCardApprovalCode { get; set; }
        string CreditCardNumber { get; set; }
        string Data { get; set; }
        string Description { get; set; }
        int PaymentID { get; set; }
        bool Swiped { get; set; }
        bool IsOverTendering { get; set; }
        decimal DebitSurcharge { get; set; }
        void ChangeAmount(decimal amount);
    }

    /// <summary>The POS transaction being tendered.</summary>
    public interface ITransaction
    {
        int TransactionNumber { get; }
        decimal Transaction_Total { get; }
        decimal AccountPayment_Amount { get; }
        RecallType RecallType { get; }
        ITransaction SelectedRecallTransaction { get; }
        IEnumerable<ITenderEntry> TenderEntry_GetCollectionByTransactionNumber(int transactionNumber);
        void TenderEntry_Save(ITenderEntry tenderEntry);
    }
}
