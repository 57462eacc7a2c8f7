// Stand-in for the card web service that processor 041 calls through WCF (BasicHttpBinding, SOAP 1.1)
// at http://<host>:<port>/RenvoliaCardSvc/CardService.svc/soapCardSvc, contract "ICardService"
// (namespace http://tempuri.org/, data contracts as in 041's CardSvrClient.cs). Amounts and balances
// are in cents. Cards, balances and transactions are kept in memory: a card is created by its first
// fund; redeems need the balance; a pre-auth holds the amount until its commit or cancel
// (PreAuthReference = the pre-auth's TransRef); void (OrigTransRef) and reversal
// (ClientTransNoOriginal = the original TransRef) undo the original once; commit marks the
// transaction named by TransRef committed; GetCardInfo2 returns the balance and the last 10
// transactions; orders keep the GiftCardOrder XML under TransRef until committed.
// Decline rule: an amount whose cents are 51 -> code 5 "Declined" (cents 98: answered after 3 s). Other codes: 10 card not
// active, 12 insufficient funds, 70 transaction not found, 91 missing card number or amount.
// VIP fund/redeem add/subtract the amount and report VIPRewardPercentage 5 on the card.
// Start: mono cardservice.exe [port]   (default 47041)
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using MirenoGiftV1;

namespace StandIns
{
    [ServiceContract(Name = "ICardService", Namespace = "http://tempuri.org/")]
    public interface ICardServiceHost
    {
        [OperationContract(Action = "http://tempuri.org/ICardService/Fund", ReplyAction = "http://tempuri.org/ICardService/FundResponse")]
        CardTransResponse Fund(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/VIPFund", ReplyAction = "http://tempuri.org/ICardService/VIPFundResponse")]
        CardTransResponse VIPFund(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/Redeem", ReplyAction = "http://tempuri.org/ICardService/RedeemResponse")]
        CardTransResponse Redeem(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/VIPRedeem", ReplyAction = "http://tempuri.org/ICardService/VIPRedeemResponse")]
        CardTransResponse VIPRedeem(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/RedeemAuth", ReplyAction = "http://tempuri.org/ICardService/RedeemAuthResponse")]
        CardTransResponse RedeemAuth(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/RedeemAuthCommit", ReplyAction = "http://tempuri.org/ICardService/RedeemAuthCommitResponse")]
        CardTransResponse RedeemAuthCommit(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/RedeemAuthCancel", ReplyAction = "http://tempuri.org/ICardService/RedeemAuthCancelResponse")]
        CardTransResponse RedeemAuthCancel(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/GiftCardOrderCreate", ReplyAction = "http://tempuri.org/ICardService/GiftCardOrderCreate")]
        CardTransResponse GiftCardOrderCreate(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/GiftCardOrderCommit", ReplyAction = "http://tempuri.org/ICardService/GiftCardOrderCommit")]
        CardTransResponse GiftCardOrderCommit(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/VoidTrans", ReplyAction = "http://tempuri.org/ICardService/VoidTransResponse")]
        CardTransResponse VoidTrans(CardTransVoidRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/Reversal", ReplyAction = "http://tempuri.org/ICardService/ReversalResponse")]
        CardTransResponse Reversal(CardTransRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/CommitTrans", ReplyAction = "http://tempuri.org/ICardService/CommitTransResponse")]
        CardTransResponse CommitTrans(CardTransCommitRequest value);
        [OperationContract(Action = "http://tempuri.org/ICardService/GetCardInfo2", ReplyAction = "http://tempuri.org/ICardService/GetCardInfo2Response")]
        CardInfo GetCardInfo2(string ClientID, string CardNo);
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class CardService : ICardServiceHost
    {
        class Trx { public string Ref, Card, Type, Loc, Reg, Cashier; public int Amount, ClientTransNo; public bool Voided, Committed, Open; public DateTime When = DateTime.Now; }
        class Card { public int Balance, Held, Vip; public readonly List<Trx> Trx = new List<Trx>(); }

        readonly object _lock = new object();
        readonly Dictionary<string, Card> _cards = new Dictionary<string, Card>();
        readonly Dictionary<string, Trx> _trx = new Dictionary<string, Trx>();
        readonly Dictionary<string, string> _orders = new Dictionary<string, string>();
        int _sequence = 500000;

        /// <summary>Hosts the service on http://127.0.0.1:port/RenvoliaCardSvc/CardService.svc/soapCardSvc.</summary>
        public static ServiceHost Start(int port)
        {
            var host = new ServiceHost(new CardService());
            host.AddServiceEndpoint(typeof(ICardServiceHost), new BasicHttpBinding(),
                "http://127.0.0.1:" + port + "/RenvoliaCardSvc/CardService.svc/soapCardSvc");
            host.Open();
            return host;
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47041;
            var host = Start(port);
            Console.WriteLine("Card web service stand-in on port " + port);
            Thread.Sleep(Timeout.Infinite);
            host.Close();
        }

        static CardTransResponse Fail(int code, string detail, string card)
        {
            return new CardTransResponse { ResponseCode = code, ResponseDetail = detail, CardNo = card };
        }

        CardTransResponse Ok(string card, Trx trx)
        {
            Card c = _cards[card];
            return new CardTransResponse { ResponseCode = 0, CardNo = card, CardBalance = c.Balance - c.Held, TransID = trx.Ref + ":" + c.Trx.Count, CardExpDt = DateTime.Today.AddYears(5) };
        }

        /// <summary>Records one money movement on a card (sign +1 adds, -1 takes, 0 holds).</summary>
        CardTransResponse Post(CardTransRequest r, string type, int sign, int vip = 0)
        {
            if (string.IsNullOrEmpty(r.CardNo) || r.TransAmount <= 0)
                return Fail(91, "Card number and amount are required", r.CardNo);
            if (r.TransAmount % 100 == 51)
                return Fail(5, "Declined", r.CardNo);
            if (r.TransAmount % 100 == 98)
                Thread.Sleep(3000);
            lock (_lock)
            {
                Card card;
                if (!_cards.TryGetValue(r.CardNo, out card))
                {
                    if (sign <= 0)
                        return Fail(10, "Card " + r.CardNo + " is not active", r.CardNo);
                    _cards[r.CardNo] = card = new Card();
                }
                if (sign <= 0 && card.Balance - card.Held < r.TransAmount)
                    return Fail(12, "Insufficient funds on card " + r.CardNo, r.CardNo);
                if (sign == 0) card.Held += r.TransAmount; else card.Balance += sign * r.TransAmount;
                if (vip > 0) card.Vip = vip;
                var trx = new Trx { Ref = string.IsNullOrEmpty(r.TransRef) ? (++_sequence).ToString() : r.TransRef, Card = r.CardNo, Type = type, Amount = r.TransAmount,
                    Loc = r.TransLoc, Reg = r.TransReg, Cashier = r.CashierID, ClientTransNo = r.ClientTransNo, Open = sign == 0 };
                card.Trx.Add(trx);
                _trx[trx.Ref] = trx;
                return Ok(r.CardNo, trx);
            }
        }

        /// <summary>Undoes the transaction named by <paramref name="reference"/> once.</summary>
        CardTransResponse Undo(string card, string reference, string type, string transRef)
        {
            lock (_lock)
            {
                Trx original;
                if (reference == null || !_trx.TryGetValue(reference, out original) || original.Voided || original.Card != card)
                    return Fail(70, "Transaction " + reference + " not found", card);
                Card c = _cards[card];
                if (original.Open) c.Held -= original.Amount;
                else c.Balance += (original.Type.Contains("Redeem") ? 1 : -1) * original.Amount;
                original.Voided = true;
                var trx = new Trx { Ref = string.IsNullOrEmpty(transRef) ? (++_sequence).ToString() : transRef, Card = card, Type = type, Amount = original.Amount };
                c.Trx.Add(trx);
                return Ok(card, trx);
            }
        }

        public CardTransResponse Fund(CardTransRequest value) { return Post(value, "Fund", 1); }
        public CardTransResponse VIPFund(CardTransRequest value) { return Post(value, "VIPFund", 1, 5); }
        public CardTransResponse Redeem(CardTransRequest value) { return Post(value, "Redeem", -1); }
        public CardTransResponse VIPRedeem(CardTransRequest value) { return Post(value, "VIPRedeem", -1, 5); }
        public CardTransResponse RedeemAuth(CardTransRequest value) { return Post(value, "RedeemAuth", 0); }

        public CardTransResponse RedeemAuthCommit(CardTransRequest value)
        {
            lock (_lock)
            {
                Trx auth;
                if (value.PreAuthReference == null || !_trx.TryGetValue(value.PreAuthReference, out auth) || !auth.Open || auth.Voided || auth.Card != value.CardNo)
                    return Fail(70, "Pre-authorization " + value.PreAuthReference + " not found", value.CardNo);
                if (value.TransAmount > auth.Amount)
                    return Fail(12, "Amount exceeds the pre-authorization", value.CardNo);
                Card c = _cards[auth.Card];
                c.Held -= auth.Amount;
                c.Balance -= value.TransAmount;
                auth.Open = false;
                auth.Committed = true;
                var trx = new Trx { Ref = string.IsNullOrEmpty(value.TransRef) ? (++_sequence).ToString() : value.TransRef, Card = auth.Card, Type = "RedeemAuthCommit", Amount = value.TransAmount };
                c.Trx.Add(trx);
                _trx[trx.Ref] = trx;
                return Ok(auth.Card, trx);
            }
        }

        public CardTransResponse RedeemAuthCancel(CardTransRequest value) { return Undo(value.CardNo, value.PreAuthReference, "RedeemAuthCancel", value.TransRef); }
        public CardTransResponse VoidTrans(CardTransVoidRequest value) { return Undo(value.CardNo, value.OrigTransRef, "Void", value.TransRef); }
        public CardTransResponse Reversal(CardTransRequest value) { return Undo(value.CardNo, value.ClientTransNoOriginal, "Reversal", value.TransRef); }

        public CardTransResponse CommitTrans(CardTransCommitRequest value)
        {
            lock (_lock)
            {
                Trx trx;
                if (value.TransRef == null || !_trx.TryGetValue(value.TransRef, out trx) || trx.Card != value.CardNo)
                    return Fail(70, "Transaction " + value.TransRef + " not found", value.CardNo);
                trx.Committed = true;
                return Ok(trx.Card, trx);
            }
        }

        public CardTransResponse GiftCardOrderCreate(CardTransRequest value)
        {
            if (string.IsNullOrEmpty(value.GiftCardOrder) || !value.GiftCardOrder.Contains("<GiftPromoCardOrder>"))
                return Fail(91, "Gift card order is required", value.CardNo);
            lock (_lock)
            {
                _orders[value.TransRef] = value.GiftCardOrder;
                return new CardTransResponse { ResponseCode = 0, TransID = value.TransRef + ":" + _orders.Count, CardBalance = 0 };
            }
        }

        public CardTransResponse GiftCardOrderCommit(CardTransRequest value)
        {
            lock (_lock)
            {
                string order;
                if (!_orders.TryGetValue(value.ClientTransNoOriginal ?? "", out order))
                    return Fail(70, "Order " + value.ClientTransNoOriginal + " not found", value.CardNo);
                _orders.Remove(value.ClientTransNoOriginal);
                return new CardTransResponse { ResponseCode = 0, TransID = value.TransRef + ":1", CardBalance = 0 };
            }
        }

        public CardInfo GetCardInfo2(string ClientID, string CardNo)
        {
            lock (_lock)
            {
                Card c;
                if (!_cards.TryGetValue(CardNo ?? "", out c))
                    return new CardInfo { CardType = "PTREEGC", GiftCardStatus = 0, CardTransList = "" };
                var list = c.Trx.AsEnumerable().Reverse().Take(10).Select(t => string.Format(
                    "<transRec transNo=\"{0}\" transType=\"{1}\" transAmt=\"{2:0.00}\" transLoc=\"{3}\" transReg=\"{4}\" transCsh=\"{5}\" transDtTm=\"{6:yyyy-MM-dd HH:mm:ss}\" transVoided=\"{7}\"/>",
                    t.Ref, t.Type, t.Amount / 100m, t.Loc, t.Reg, t.Cashier, t.When, t.Voided ? 1 : 0));
                return new CardInfo { CardType = "PTREEGC", CurrentBalance = c.Balance - c.Held, VIPRewardPercentage = c.Vip, GiftCardStatus = 1,
                    CardCurrency = "CAD", CardExpDt = DateTime.Today.AddYears(5), CardTransList = string.Concat(list) };
            }
        }
    }
}
