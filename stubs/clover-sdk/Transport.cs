// Stand-in for the card-terminal vendor's remote-pay SDK (transport, namespace com.clover.remotepay.transport), which
// processor 001 (Clover) uses: where the device is, the pairing callbacks, and the device-status and payment queries.
namespace com.clover.remotepay.transport
{
    /// <summary>
    /// Where the device is (Endpoint, e.g. "wss://10.0.0.5:12345/remote_pay"), the auth token of an earlier pairing, and
    /// the pairing callbacks: the code to show to the cashier, the new token once the code was entered, and each state.
    /// </summary>
    public class PairingDeviceConfiguration
    {
        public delegate void OnPairingCodeHandler(string pairingCode);
        public delegate void OnPairingSuccessHandler(string pairingAuthToken);
        public delegate void OnPairingStateHandler(string state, string message);

        public string Endpoint { get; set; }
        public string PosName { get; set; }
        public string PairingAuthToken { get; set; }
        public OnPairingCodeHandler OnPairingCode { get; set; }
        public OnPairingSuccessHandler OnPairingSuccess { get; set; }
        public OnPairingStateHandler OnPairingState { get; set; }
    }

    public class RetrieveDeviceStatusRequest
    {
        /// <summary>Also send the last message again (the device answers with its state only).</summary>
        public bool sendLastMessage;
    }

    public class RetrievePaymentRequest
    {
        public string externalPaymentId;
    }
}
