// Stand-in for the card-terminal vendor's remote-pay SDK connector (com.clover.remotepay.sdk.CloverConnector), which
// processor 001 (Clover) uses. The real connector talks to a card device over a websocket; this one does the device's
// work itself, in the calling process, one device (with its own payments and open batch) per endpoint. Each answer
// reaches the listeners on another thread a few milliseconds after the request, as a device's would.
// Rules of this device:
// - Pairing: the device accepts only the auth token it issues for its endpoint (Device.TokenFor). With any other token
//   or none it shows a new 6-digit pairing code (OnPairingCode); the cashier enters it after PairingEntryDelayMs
//   (default 1000 ms, or env CLOVER_STANDIN_PAIRING_MS), and the device then hands over its token (OnPairingSuccess)
//   and is ready. With the right token it is ready at once.
// - Sale, auth and manual refund: an amount of 0 or less is an ERROR ("Invalid amount"). Cents 51: declined (FAIL,
//   "DECLINED"); cents 52: cancelled by the customer (CANCEL). Otherwise approved for the requested amount, with a
//   generated auth code, payment id, order id and reference. The card brand follows the whole dollars: mod 4 gives
//   0 VISA, 1 MC, 2 AMEX, 3 INTERAC (a debit card, chequing). The card is read by the best entry method the request
//   allows: contactless up to 100.00, then chip, swipe, keyed (none allowed: ERROR). CVM: contactless "0" (none),
//   chip "1" (PIN), swipe or keyed "2" (signature).
// - Sale with an on-screen tip: the customer picks 15% (rounded down). Auth: an open tab (PENDING) until tip adjust.
// - Tip adjust: only an approved, not voided auth of this device, by payment id. Void: by payment and order id, once.
//   Refund payment: of a payment of this device, at most its amount. Otherwise FAIL with the reason.
// - Closeout: with AllowOpenTabs false and an open auth: FAIL. Otherwise the batch (count, sales, tips, refunds of
//   the approved, not voided payments since the last closeout) is closed under a new batch id.
// - Reset and device status answer IDLE; retrieve payment finds a payment by its external id.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using com.clover.remotepay.transport;
using com.clover.sdk.v3.payments;

namespace com.clover.remotepay.sdk
{
    public class CloverConnector : IDisposable
    {
        private readonly List<ICloverConnectorListener> _listeners = new List<ICloverConnectorListener>();
        private readonly Device _device;
        private volatile bool _ready;

        public PairingDeviceConfiguration Configuration { get; private set; }
        public MerchantInfo MerchantInfo { get; private set; }
        public bool IsReady { get { return _ready; } }

        public CloverConnector(PairingDeviceConfiguration configuration)
        {
            Configuration = configuration;
            _device = Device.For(configuration.Endpoint);
        }

        /// <summary>Connects to the device: ready with its token, else pairing (see the rules at the top).</summary>
        public void InitializeConnection()
        {
            Post(() =>
            {
                Each(l => l.OnDeviceConnected());
                string token = Device.TokenFor(Configuration.Endpoint);
                if (Configuration.PairingAuthToken == token)
                {
                    Ready();
                    return;
                }

                string code = _device.NewPairingCode();
                Configuration.OnPairingState?.Invoke("PENDING", "Pairing code shown on the device");
                Configuration.OnPairingCode?.Invoke(code);
                Thread.Sleep(Device.PairingEntryDelayMs);
                Configuration.PairingAuthToken = token;
                Configuration.OnPairingState?.Invoke("PAIRED", "Pairing code " + code + " entered");
                Configuration.OnPairingSuccess?.Invoke(token);
                Ready();
            });
        }

        private void Ready()
        {
            MerchantInfo = _device.Merchant;
            _ready = true;
            Each(l => l.OnDeviceReady(MerchantInfo));
        }

        public void AddCloverConnectorListener(ICloverConnectorListener listener) { lock (_listeners) _listeners.Add(listener); }
        public void RemoveCloverConnectorListener(ICloverConnectorListener listener) { lock (_listeners) _listeners.Remove(listener); }

        public void Sale(SaleRequest request) { Answer(() => _device.Pay(request, "SALE"), r => Each(l => l.OnSaleResponse(Copy<SaleResponse>(r)))); }
        public void Auth(AuthRequest request) { Answer(() => _device.Pay(request, "AUTH"), r => Each(l => l.OnAuthResponse(Copy<AuthResponse>(r)))); }
        public void ManualRefund(ManualRefundRequest request) { Answer(() => _device.Pay(request, "CREDIT"), r => Each(l => l.OnManualRefundResponse(Copy<ManualRefundResponse>(r)))); }
        public void RefundPayment(RefundPaymentRequest request) { Answer(() => _device.Refund(request), r => Each(l => l.OnRefundPaymentResponse(Copy<RefundPaymentResponse>(r)))); }
        public void VoidPayment(VoidPaymentRequest request) { Answer(() => _device.Void(request), r => Each(l => l.OnVoidPaymentResponse(Copy<VoidPaymentResponse>(r)))); }
        public void TipAdjustAuth(TipAdjustAuthRequest request) { Answer(() => _device.TipAdjust(request), r => Each(l => l.OnTipAdjustAuthResponse(Copy<TipAdjustAuthResponse>(r)))); }
        public void Closeout(CloseoutRequest request) { Answer(() => _device.Closeout(request), r => Each(l => l.OnCloseoutResponse(r))); }
        public void ResetDevice() { Answer(() => new DeviceStateResponse { State = "IDLE" }, r => Each(l => l.OnResetDeviceResponse(r))); }
        public void RetrieveDeviceStatus(RetrieveDeviceStatusRequest request) { Answer(() => new DeviceStateResponse { State = "IDLE" }, r => Each(l => l.OnRetrieveDeviceStatusResponse(r))); }
        public void RetrievePayment(RetrievePaymentRequest request) { Answer(() => _device.Find(request.externalPaymentId), r => Each(l => l.OnRetrievePaymentResponse(r))); }

        public void Dispose()
        {
            _ready = false;
            Each(l => l.OnDeviceDisconnected());
        }

        private static T Copy<T>(PaymentResponse r) where T : PaymentResponse, new()
        {
            return new T { Result = r.Result, Reason = r.Reason, Message = r.Message, Payment = r.Payment };
        }

        private void Answer<T>(Func<T> work, Action<T> deliver)
        {
            if (!_ready)
                throw new InvalidOperationException("Device is not ready");
            Post(() => deliver(work()));
        }

        private void Each(Action<ICloverConnectorListener> call)
        {
            ICloverConnectorListener[] listeners;
            lock (_listeners) listeners = _listeners.ToArray();
            foreach (var l in listeners)
                call(l);
        }

        private static void Post(Action action)
        {
            ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(20); action(); });
        }
    }

    /// <summary>One simulated device: its merchant, payments and open batch (rules at the top of this file).</summary>
    internal class Device
    {
        private static readonly Dictionary<string, Device> _devices = new Dictionary<string, Device>();
        private static readonly Random _random = new Random();

        internal static int PairingEntryDelayMs
        {
            get
            {
                int ms;
                return Int32.TryParse(Environment.GetEnvironmentVariable("CLOVER_STANDIN_PAIRING_MS"), out ms) ? ms : 1000;
            }
        }

        private readonly List<Payment> _payments = new List<Payment>();
        private readonly List<Payment> _batch = new List<Payment>();
        private readonly Dictionary<string, string> _kind = new Dictionary<string, string>();
        private int _transactionNo;

        internal MerchantInfo Merchant { get; private set; }

        internal static Device For(string endpoint)
        {
            lock (_devices)
            {
                Device d;
                if (!_devices.TryGetValue(endpoint ?? string.Empty, out d))
                {
                    d = new Device();
                    d.Merchant = new MerchantInfo { MerchantID = "M" + Hex(endpoint).Substring(0, 10).ToUpper(), MerchantName = "Stand-in merchant", DeviceSerial = "C0" + Hex("serial" + endpoint).Substring(0, 10).ToUpper() };
                    _devices[endpoint ?? string.Empty] = d;
                }
                return d;
            }
        }

        internal static string TokenFor(string endpoint)
        {
            return Hex("clover-stand-in-token:" + endpoint).Substring(0, 32);
        }

        private static string Hex(string text)
        {
            using (var sha = SHA256.Create())
                return string.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(text ?? string.Empty)).Select(b => b.ToString("x2")));
        }

        private static string NewId(int length)
        {
            const string chars = "ABCDEFGHJKMNPQRSTVWXYZ0123456789";
            lock (_random)
                return new string(Enumerable.Range(0, length).Select(_ => chars[_random.Next(chars.Length)]).ToArray());
        }

        internal string NewPairingCode()
        {
            lock (_random)
                return _random.Next(0, 1000000).ToString("000000");
        }

        internal PaymentResponse Pay(TransactionRequest request, string kind)
        {
            lock (this)
            {
                if (request.Amount <= 0)
                    return new PaymentResponse { Result = ResponseCode.ERROR, Reason = "ERROR", Message = "Invalid amount" };

                CardEntryType entry;
                int methods = request.CardEntryMethods;
                if ((methods & CardEntryMethods.NFC_CONTACTLESS) != 0 && request.Amount <= 10000) entry = CardEntryType.EMV_CONTACTLESS;
                else if ((methods & CardEntryMethods.ICC_CONTACT) != 0) entry = CardEntryType.EMV_CONTACT;
                else if ((methods & CardEntryMethods.MAG_STRIPE) != 0) entry = CardEntryType.SWIPED;
                else if ((methods & CardEntryMethods.MANUAL) != 0) entry = CardEntryType.KEYED;
                else return new PaymentResponse { Result = ResponseCode.ERROR, Reason = "ERROR", Message = "No card entry method allowed" };

                long cents = request.Amount % 100;
                if (cents == 52)
                    return new PaymentResponse { Result = ResponseCode.CANCEL, Reason = "CANCEL", Message = "Transaction cancelled by the customer" };

                CardType[] brands = { CardType.VISA, CardType.MC, CardType.AMEX, CardType.INTERAC };
                string[] bins = { "476173", "545454", "371449", "452391" };
                int brand = (int)((request.Amount / 100) % 4);
                bool debit = brands[brand] == CardType.INTERAC;
                var payment = new Payment
                {
                    Id = NewId(13),
                    OrderId = NewId(13),
                    ExternalPaymentId = request.ExternalId,
                    Amount = request.Amount,
                    TenderLabel = debit ? "Debit Card" : "Credit Card",
                    CardTransaction = new CardTransaction
                    {
                        CardType = brands[brand],
                        EntryType = entry,
                        AccountType = debit ? AccountType.CHEQUING : AccountType.CREDIT,
                        State = kind == "AUTH" ? CardTransactionState.PENDING : CardTransactionState.CLOSED,
                        First6 = bins[brand],
                        Last4 = (request.Amount % 10000).ToString("0000"),
                        CardholderName = "STAND-IN/CARDHOLDER",
                        ReferenceId = NewId(12),
                        TransactionNo = (++_transactionNo).ToString("000000"),
                    }
                };
                var extra = payment.CardTransaction.Extra;
                extra["cvmResult"] = entry == CardEntryType.EMV_CONTACTLESS ? "0" : entry == CardEntryType.EMV_CONTACT ? "1" : "2";
                extra["applicationIdentifier"] = entry == CardEntryType.EMV_CONTACT || entry == CardEntryType.EMV_CONTACTLESS ? "A00000000" + (3 + brand) + "1010" : string.Empty;
                extra["applicationLabel"] = brands[brand].ToString();
                extra["authorizingNetworkName"] = brands[brand].ToString();
                extra["languageIndicator"] = "en";

                if (cents == 51)
                {
                    payment.Result = Result.FAIL;
                    return new PaymentResponse { Result = ResponseCode.FAIL, Reason = "DECLINED", Message = "DECLINED", Payment = payment };
                }

                payment.Result = Result.SUCCESS;
                payment.CardTransaction.AuthCode = NewId(6);
                var sale = request as SaleRequest;
                if (sale != null && sale.TipMode == TipMode.ON_SCREEN_BEFORE_PAYMENT)
                    payment.TipAmount = request.Amount * 15 / 100;

                _payments.Add(payment);
                _batch.Add(payment);
                _kind[payment.Id] = kind;
                return new PaymentResponse { Result = ResponseCode.SUCCESS, Reason = "APPROVED", Message = "APPROVED", Payment = payment };
            }
        }

        private Payment Get(string paymentId)
        {
            return _payments.FirstOrDefault(p => p.Id == paymentId);
        }

        internal PaymentResponse TipAdjust(TipAdjustAuthRequest request)
        {
            lock (this)
            {
                var p = Get(request.PaymentID);
                string reason = p == null ? "Payment not found" : _kind[p.Id] != "AUTH" ? "Payment is not an auth"
                    : p.Result == Result.VOIDED ? "Payment is voided" : !_batch.Contains(p) ? "Payment is closed out"
                    : request.TipAmount < 0 ? "Invalid tip amount" : null;
                if (reason != null)
                    return new PaymentResponse { Result = ResponseCode.FAIL, Reason = "FAIL", Message = reason, Payment = p };
                p.TipAmount = request.TipAmount;
                p.CardTransaction.State = CardTransactionState.CLOSED;
                return new PaymentResponse { Result = ResponseCode.SUCCESS, Reason = "APPROVED", Message = "Tip adjusted", Payment = p };
            }
        }

        internal PaymentResponse Void(VoidPaymentRequest request)
        {
            lock (this)
            {
                var p = Get(request.PaymentId);
                string reason = p == null ? "Payment not found" : p.OrderId != request.OrderId ? "Payment is not on this order"
                    : p.Result == Result.VOIDED ? "Payment already voided" : null;
                if (reason != null)
                    return new PaymentResponse { Result = ResponseCode.FAIL, Reason = "FAIL", Message = reason };
                p.Result = Result.VOIDED;
                return new PaymentResponse { Result = ResponseCode.SUCCESS, Reason = "APPROVED", Message = "Voided (" + request.VoidReason + ")", Payment = p };
            }
        }

        internal PaymentResponse Refund(RefundPaymentRequest request)
        {
            lock (this)
            {
                var p = Get(request.PaymentId);
                long amount = p == null ? 0 : request.FullRefund ? p.Amount : request.Amount;
                string reason = p == null ? "Payment not found" : p.Result != Result.SUCCESS ? "Payment is not refundable"
                    : amount <= 0 || amount > p.Amount ? "Invalid refund amount" : null;
                if (reason != null)
                    return new PaymentResponse { Result = ResponseCode.FAIL, Reason = "FAIL", Message = reason };
                var credit = new Payment { Id = NewId(13), OrderId = p.OrderId, Amount = amount, Result = Result.SUCCESS, TenderLabel = p.TenderLabel, CardTransaction = p.CardTransaction };
                _payments.Add(credit);
                _batch.Add(credit);
                _kind[credit.Id] = "CREDIT";
                return new PaymentResponse { Result = ResponseCode.SUCCESS, Reason = "APPROVED", Message = "Refunded", Payment = credit };
            }
        }

        internal CloseoutResponse Closeout(CloseoutRequest request)
        {
            lock (this)
            {
                var open = _batch.Where(p => p.Result == Result.SUCCESS && p.CardTransaction.State == CardTransactionState.PENDING).ToList();
                if (!request.AllowOpenTabs && open.Count > 0)
                    return new CloseoutResponse { Result = ResponseCode.FAIL, Reason = "FAIL", Message = open.Count + " open tab(s) in the batch" };
                var done = _batch.Where(p => p.Result == Result.SUCCESS).ToList();
                var response = new CloseoutResponse
                {
                    Result = ResponseCode.SUCCESS,
                    Reason = "APPROVED",
                    Message = "Batch closed",
                    BatchId = NewId(13),
                    PaymentCount = done.Count,
                    SalesTotal = done.Where(p => _kind[p.Id] != "CREDIT").Sum(p => p.Amount),
                    TipTotal = done.Sum(p => p.TipAmount),
                    RefundTotal = done.Where(p => _kind[p.Id] == "CREDIT").Sum(p => p.Amount),
                };
                _batch.Clear();
                return response;
            }
        }

        internal RetrievePaymentResponse Find(string externalPaymentId)
        {
            lock (this)
            {
                var p = _payments.LastOrDefault(x => !string.IsNullOrEmpty(externalPaymentId) && x.ExternalPaymentId == externalPaymentId);
                return new RetrievePaymentResponse
                {
                    Result = p == null ? ResponseCode.FAIL : p.Result == Result.SUCCESS ? ResponseCode.SUCCESS : ResponseCode.FAIL,
                    Reason = p == null ? "NOT_FOUND" : "FOUND",
                    Message = p == null ? "Payment not found" : p.Result.ToString(),
                    ExternalPaymentId = externalPaymentId,
                    Payment = p,
                };
            }
        }
    }
}
