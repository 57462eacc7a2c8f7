// Stand-in for the REST gift-card gateway that library 038 (RenteDex/WebAPIClient) and processor 014
// call: POST <apiurl>/api/GiftCard/<operation> with a GiftCardRequest as JSON and Basic credentials
// base64("<user>:<key>"), answered with a GiftCardResponse as JSON (amounts in cents).
// Cards, balances, holds and transactions are kept in memory, computed from the requests:
// Activate/CreditActivate open a card with Amount (an open card: 1 "Card already active");
// Increment/VIPFund add (and open an unknown card); Redeem/VIPRedeem take (12 insufficient funds),
// RedeemForce takes without the check; CreditRefund adds back; EmptyCard takes the whole balance;
// RedeemPreAuth/RedeemAuth hold Amount; RedeemPreAuthCommit/RedeemAuthCommit and CommitTrans on a
// pre-auth take the held amount (CommitTrans on another transaction marks it committed);
// RedeemPreAuthCancel/RedeemAuthCancel release a hold; VoidTrans undoes its original once;
// BalanceTransfer moves the whole balance of CardNumber to TargetCardNumber; Balance and
// TransactionHistory report. The original is named by OriginalTransRef (else VoidTransId).
// Codes: 10 card not activated, 11 no card number, 12 insufficient funds, 70 original not found,
// 1 declined: an amount whose cents are 51. A missing or wrong user/key -> HTTP 401; other
// operations -> HTTP 404.
// Start: mono giftcard-gateway.exe [port [https]] [key...]   (default port 47038, plain HTTP; "https" serves
// paymentgateway.pfx for the name paymentgateway.example; accepted key default "YOUR_API_KEY")
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace StandIns
{
    public class GiftCardGateway
    {
        class Trx { public string Id, Card, Type, Pos, Loc, Reg, Cashier; public int Amount, Change; public bool Voided, Hold, Committed; public DateTime When = DateTime.Now; }
        class Card { public int Balance, Held; public readonly List<Trx> Trx = new List<Trx>(); }

        readonly object _lock = new object();
        readonly Dictionary<string, Card> _cards = new Dictionary<string, Card>();
        readonly Dictionary<string, Trx> _trx = new Dictionary<string, Trx>();
        readonly HashSet<string> _keys;
        int _sequence = 700000;

        public GiftCardGateway(params string[] keys)
        {
            _keys = new HashSet<string>(keys.Length > 0 ? keys : new[] { "YOUR_API_KEY" });
        }

        public static MiniHttp Start(int port, X509Certificate2 cert, params string[] keys)
        {
            return new MiniHttp(port, cert, new GiftCardGateway(keys).Handle);
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47038;
            bool https = args.Length > 1 && args[1] == "https";
            string dir = Path.GetDirectoryName(typeof(GiftCardGateway).Assembly.Location);
            using (Start(port, https ? new X509Certificate2(Path.Combine(dir, "paymentgateway.pfx"), "stand-in") : null, args.Skip(https ? 2 : 1).ToArray()))
            {
                Console.WriteLine("Gift-card gateway stand-in on port " + port + (https ? " (https)" : ""));
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public HttpResp Handle(HttpReq req)
        {
            string auth = req.Header("Authorization") ?? "";
            string[] cred = auth.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(new[] { ':' }, 2) : new string[0];
            if (cred.Length != 2 || cred[0].Length == 0 || !_keys.Contains(cred[1]))
                return new HttpResp(401, "text/plain", "Unauthorized");
            if (req.Method != "POST" || !req.Path.StartsWith("/api/GiftCard/"))
                return new HttpResp(404, "text/plain", "Not found");
            JObject r = JObject.Parse(req.Body);
            JObject resp;
            lock (_lock)
                resp = Process(req.Path.Substring("/api/GiftCard/".Length), r);
            return resp == null ? new HttpResp(404, "text/plain", "Not found") : new HttpResp(200, "application/json", resp.ToString(Formatting.None));
        }

        static JObject Fail(int code, string detail)
        {
            return new JObject { ["ResponseCode"] = code, ["ResponseDetail"] = detail };
        }

        JObject Process(string op, JObject r)
        {
            string number = (string)r["CardNumber"];
            int amount = (int?)r["Amount"] ?? 0;
            if (string.IsNullOrWhiteSpace(number))
                return Fail(11, "Card number is required");
            if (amount % 100 == 51)
                return Fail(1, "Declined");
            Card card;
            _cards.TryGetValue(number, out card);
            string originalRef = (string)r["OriginalTransRef"];
            if (string.IsNullOrEmpty(originalRef)) originalRef = (string)r["VoidTransId"];
            Trx original = null;
            if (originalRef != null) _trx.TryGetValue(originalRef, out original);
            switch (op)
            {
                case "Activate":
                case "CreditActivate":
                    if (card != null)
                        return Fail(1, "Card already active");
                    _cards[number] = card = new Card();
                    return Post(card, number, op, amount, r);
                case "Increment":
                case "VIPFund":
                case "CreditRefund":
                    if (card == null)
                    {
                        if (op == "CreditRefund") return Fail(10, "Card not activated");
                        _cards[number] = card = new Card();
                    }
                    return Post(card, number, op, amount, r);
            }
            if (card == null)
                return Fail(10, "Card not activated");
            int available = card.Balance - card.Held;
            switch (op)
            {
                case "Balance":
                    return Reply(card, number, null, r);
                case "Redeem":
                case "VIPRedeem":
                case "RedeemPreAuth":
                case "RedeemAuth":
                    if (amount > available)
                        return Fail(12, "Insufficient funds");
                    return Post(card, number, op, -amount, r, hold: op.Contains("Auth"));
                case "RedeemForce":
                    return Post(card, number, op, -amount, r);
                case "EmptyCard":
                    return Post(card, number, op, -available, r);
                case "BalanceTransfer":
                    string targetNumber = (string)r["TargetCardNumber"];
                    Card target;
                    if (!_cards.TryGetValue(targetNumber ?? "", out target))
                        return Fail(10, "Target card not activated");
                    JObject from = Post(card, number, op, -available, r);
                    Post(target, targetNumber, op, available, r);
                    from["TargetCardNumber"] = targetNumber;
                    from["TargetCardBalance"] = target.Balance - target.Held;
                    return from;
                case "RedeemPreAuthCommit":
                case "RedeemAuthCommit":
                case "CommitTrans":
                    if (original == null || original.Card != number || original.Voided || original.Committed)
                        return Fail(70, "Original transaction not found");
                    original.Committed = true;
                    if (!original.Hold)
                        return Reply(card, number, original, r);
                    card.Held -= original.Amount;
                    original.Hold = false;
                    return Post(card, number, op, -(amount > 0 && amount < original.Amount ? amount : original.Amount), r);
                case "RedeemPreAuthCancel":
                case "RedeemAuthCancel":
                case "VoidTrans":
                    if (original == null || original.Card != number || original.Voided || (op != "VoidTrans" && !original.Hold))
                        return Fail(70, "Original transaction not found");
                    if (!original.Hold && available - original.Change < 0)
                        return Fail(12, "Insufficient funds");
                    original.Voided = true;
                    if (original.Hold) { card.Held -= original.Amount; original.Hold = false; return Post(card, number, op, 0, r); }
                    return Post(card, number, op, -original.Change, r);
                case "TransactionHistory":
                    JObject history = Reply(card, number, null, r);
                    history["TransactionHistory"] = new JArray(card.Trx.Select(t => new JObject
                    {
                        ["Amount"] = t.Amount, ["AuthCode"] = t.Id, ["CashierId"] = t.Cashier, ["IsVoided"] = t.Voided, ["LocationId"] = t.Loc,
                        ["POSTransId"] = t.Pos, ["RegisterId"] = t.Reg, ["TransDate"] = t.When, ["TransType"] = t.Type,
                    }));
                    return history;
            }
            return null;
        }

        /// <summary>Records a movement of <paramref name="change"/> cents (a hold when <paramref name="hold"/>) and answers it.</summary>
        JObject Post(Card card, string number, string op, int change, JObject r, bool hold = false)
        {
            if (hold) card.Held -= change; else card.Balance += change;
            var trx = new Trx
            {
                Id = "GC" + (++_sequence), Card = number, Type = op, Amount = Math.Abs(change), Change = change, Hold = hold, Pos = (string)r["POSTransId"],
                Loc = (string)r["LocationId"], Reg = (string)r["RegisterId"], Cashier = (string)r["CashierId"],
            };
            card.Trx.Add(trx);
            _trx[trx.Id] = trx;
            return Reply(card, number, trx, r);
        }

        static JObject Reply(Card card, string number, Trx trx, JObject r)
        {
            int balance = card.Balance - card.Held;
            var reply = new JObject
            {
                ["ResponseCode"] = 0, ["CardNumber"] = number, ["Balance"] = balance, ["InvoiceNumber"] = r["InvoiceNumber"],
                ["ApprovedAmount"] = trx == null ? 0 : trx.Amount, ["TransDate"] = DateTime.Now, ["CardActive"] = true,
            };
            if (trx != null)
            {
                reply["AuthCode"] = trx.Id;
                reply["TransID"] = trx.Id;
                reply["Receipt"] = string.Format("GIFT CARD {0}\r\n{1} {2:0.00}\r\nAUTH {3}\r\nBALANCE {4:0.00}", number.Substring(Math.Max(0, number.Length - 4)).PadLeft(number.Length, '*'), trx.Type.ToUpper(), trx.Amount / 100m, trx.Id, balance / 100m);
            }
            return reply;
        }
    }
}
