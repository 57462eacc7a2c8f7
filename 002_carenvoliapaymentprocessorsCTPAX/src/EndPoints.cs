/*
 * Holds the payment gateway's REST endpoint URLs as format strings and turns them into full
 * addresses at run time. Each constant keeps the path fixed and leaves the host as the {0}
 * placeholder. GetEndPoint fills that placeholder from the shared static EndPointHostName.
 * Program.Main overwrites EndPointHostName from the second launch field before the listener
 * starts, so every URL built after start-up points at that host. Until that assignment runs, URLs
 * point at the default host.
 */
using System;

namespace ca.renvolia.paymentprocessors.CT.PAX
{
    public static class EndPoints
    {
        /// <summary>
        /// Every constant follows the same pattern: a single {0} placeholder for the host name,
        /// then a fixed "/v1/..." path, so none is usable without passing it through GetEndPoint.
        /// </summary>
        public const string Ack = "https://{0}/v1/ack";
        public const string Cash = "https://{0}/v1/cash";
        public const string CloseBatch = "https://{0}/v1/closeBatch";
        public const string Completion = "https://{0}/v1/completion";
        public const string ForcePost = "https://{0}/v1/forcePost";
        public const string IOPPurchase = "https://{0}/v1/iopPurchase";
        public const string IOPRefund = "https://{0}/v1/iopRefund";
        public const string Nack = "https://{0}/v1/nack";
        public const string PreAuthorization = "https://{0}/v1/preAuthorization";
        public const string PreAuthorizationWithToken = "https://{0}/v1/preAuthorizationWithToken";
        public const string Purchase = "https://{0}/v1/purchase";
        public const string PurchaseWithToken = "https://{0}/v1/purchaseWithToken";
        public const string Recover = "https://{0}/v1/recover";
        /// <summary>
        /// Endpoints for recurring billing share the "/v1/recur/" prefix; unlike the top-level
        /// paths, most of their final segments start with a capital letter.
        /// </summary>
        public const string RecurringAck = "https://{0}/v1/recur/ack";
        public const string RecurringAddSubscription = "https://{0}/v1/recur/AddSubscription";
        public const string RecurringAddUser = "https://{0}/v1/recur/AddUser";
        public const string RecurringCreateSession = "https://{0}/v1/recur/CreateSession";
        public const string RecurringDeleteSubscription = "https://{0}/v1/recur/DelSubscription";
        public const string RecurringDeleteUser = "https://{0}/v1/recur/DelUser";
        public const string RecurringGetResponse = "https://{0}/v1/recur/GetResponse";
        public const string RecurringInfoInvoice = "https://{0}/v1/recur/InfoInvoice";
        public const string RecurringInfoSubscription = "https://{0}/v1/recur/InfoSubscription";
        public const string RecurringInfoUser = "https://{0}/v1/recur/InfoUser";
        public const string RecurringModifySubscription = "https://{0}/v1/recur/ModSubscription";
        public const string RecurringModifyUser = "https://{0}/v1/recur/ModUser";
        public const string RecurringModiyInvoice = "https://{0}/v1/recur/ModInvoice";
        public const string RecurringNack = "https://{0}/v1/recur/nack";
        public const string RecurringVerifyUser = "https://{0}/v1/recur/VerifyUser";
        /// <summary>
        /// Endpoints for redirect sessions share the "/v1/redirect/" prefix.
        /// </summary>
        public const string RedirectCreatePreauthSession = "https://{0}/v1/redirect/CreatePreAuthSession";
        public const string RedirectCreatePurchaseSession = "https://{0}/v1/redirect/CreatePurchaseSession";
        public const string RedirectGetResponse = "https://{0}/v1/redirect/GetResponse";
        public const string Refund = "https://{0}/v1/refund";
        public const string RefundWithToken = "https://{0}/v1/refundWithToken";
        public const string RefundWithoutCard = "https://{0}/v1/refundWithoutCard";
        public const string StandaloneCompletion = "https://{0}/v1/standaloneCompletion";
        public const string TotalBatch = "https://{0}/v1/totalBatch";
        public const string VerifyAccount = "https://{0}/v1/verifyAccount";
        public const string Void = "https://{0}/v1/void";

        /// <summary>
        /// Mutable and shared process-wide; Program.Main replaces it with the host given in the
        /// launch argument, and the value seen by GetEndPoint is whichever one was assigned last.
        /// </summary>
        public static string EndPointHostName = "test.api.payfacto.cloud";

        public static string GetEndPoint(string endpoint)
        {
            return string.Format(endpoint, EndPointHostName);
        }
    }
}
