// Stand-in for the Galvatro POS engine's plug-in interop (namespace IPOSPlugin), which can't be had.
// Only the members that plug-in 045 implements (IPOSTransactionExtension_5_0_5 and its bases) and calls
// on the engine (IPOS, IPOS_4_1_3). Every call passes PumpProtocol parameter strings ({Key=Value,...}).
// No rule of its own: the engine side (an IPOS) is written by the host, e.g. 045's example.
namespace IPOSPlugin
{
    /// <summary>What the engine offers a plug-in: displays, prompts, items, receipts and completions.</summary>
    public interface IPOS
    {
        void DisplayMessage(string inParams, out string outParams);
        void Prompt(string inParams, out string outParams);
        void PromptList(string inParams, ref string outParams);
        void Discount(string inParams, out string outParams);
        void RemoveDiscount(string inParams, out string outParams);
        void PluginItemSold(string inParams, out string outParams);
        void Receipt(string inParams, ref string outParams);
        void TenderCompletion(string inParams, ref string outParams);
        void GenericFunctionCompletion(string inParams, out string outParams);
        void ReadCardCompletion(string inParams, out string outParams);
        void AbortAsyncOperation(string inParams, out string outParams);
    }

    /// <summary>The 4.1.3 engine interface; the plug-in only tells it apart from IPOS.</summary>
    public interface IPOS_4_1_3 : IPOS
    {
    }

    /// <summary>Start-up calls of every plug-in.</summary>
    public interface IPOSTransactionExtension
    {
        void Init(string inParams, out string outParams);
        void SetConfiguration(string inParams, out string outParams);
    }

    /// <summary>The engine's events during the day and the sale.</summary>
    public interface IPOSTransactionExtension_4_1_2 : IPOSTransactionExtension
    {
        void Setup(string inParams, out string outParams);
        void Open(object inPOS, string inParams, out string outParams);
        void Close(string inParams, out string outParams);
        void Timer(string inParams, out string outParams);
        void AbortAsyncOperation(string inParams, out string outParams);
        void Login(string inParams, out string outParams);
        void Logout(string inParams, out string outParams);
        void EndTransaction(string inParams, out string outParams);
        void BeforeHold(string inParams, out string outParams);
        void Hold(string inParams, out string outParams);
        void RestoreHold(string inParams, out string outParams);
        void CancelSale(string inParams, out string outParams);
        void StartReversalValidation(string InParams, out string OutParams);
        void EndReversalValidation(string InParams, out string OutParams);
        void BeforeCustomerSelected(string inParams, out string outParams);
        void CustomerSelected(string inParams, out string outParams);
        void CustomerRemoved(string inParams, out string outParams);
        void BeforeLoyaltyCardEntered(string inParams, out string outParams);
        void LoyaltyCardEntered(string inParams, out string outParams);
        void LoyaltyCardRemoved(string inParams, out string outParams);
        void ItemBeforeSold(string inParams, out string outParams);
        void ItemSold(string inParams, out string outParams);
        void ItemRefresh(string inParams, out string outParams);
        void ItemVoided(string inParams, out string outParams);
        void SubTotal(string inParams, out string outParams);
        void BeforeTender(string inParams, out string outParams);
        void Tender(string inParams, out string outParams);
        void AfterTender(string inParams, out string outParams);
        void PrepaidActivation(string inParams, out string outParams);
        void GenericFunction(string inParams, out string outParams);
        void IsExposeMSRReader(string inParams, out string outParams);
        void ReadCard(string inParams, out string outParams);
        void Print(string inParams, out string outParams);
    }

    /// <summary>4.1.3.19: the start of a transaction.</summary>
    public interface IPOSTransactionExtension_4_1_3_19 : IPOSTransactionExtension_4_1_2
    {
        void BeginTransaction(string inParams, out string outParams);
    }

    /// <summary>5.0.5: electronic signature capture.</summary>
    public interface IPOSTransactionExtension_5_0_5 : IPOSTransactionExtension_4_1_3_19
    {
        void SignatureCapture(string InParams, out string OutParams);
    }
}
