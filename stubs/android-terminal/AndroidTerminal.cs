// Stand-in for the Android payment terminal app that processor 027 (OMNIBridge) drives: the terminal's
// side of a cashier transaction, shared by the LOCAL stand-in (this folder) and the PATHWAY relay
// (stubs/pathway-service), which plays the terminals behind it.
// Jobs: purchase, fund, refund, balance, void, activate. Amounts are cents. The approved amount is the
// requested one; the auth code and reference are generated. Gift balances: activate opens a card with the
// amount, fund adds to it, balance reads it, a purchase on an active card spends from it (refused when the
// balance is short), a refund puts it back, a void undoes the original.
// Decline rule: an amount whose cents are 51 (e.g. 10.51) is declined by the "host" (ResponseCode 303).
using System;
using System.Collections.Generic;
using System.Globalization;
using ZenbeVia;

namespace AndroidTerminalStandIn
{
    public class AndroidTerminal
    {
        class Entry { public string Action, Card, Invoice; public long Amount; }

        readonly Dictionary<string, long> _balances = new Dictionary<string, long>();
        readonly Dictionary<string, Entry> _journal = new Dictionary<string, Entry>();
        readonly Random _random = new Random();
        int _sequence;

        /// <summary>The card on the reader when the request names none.</summary>
        public const string PresentedCard = "4761739001010010";

        public static string ActionName(string code)
        {
            switch (code)
            {
                case "00": return "purchase";
                case "01": return "fund";
                case "10": return "refund";
                case "20": return "balance";
                case "30": return "void";
                case "33": return "activate";
                default: return "unknown";
            }
        }

        public ProcessorResponseParam Process(string action, long amount, string card, string invoice, string voidInvoice, string voidReference)
        {
            lock (this)
            {
                card = string.IsNullOrWhiteSpace(card) ? PresentedCard : card.Trim();
                var r = new ProcessorResponseParam { MessageIdentifier = invoice, InvoiceNo = invoice, CardEntryMode = "C" };
                long balance;
                bool gift = _balances.TryGetValue(card, out balance);
                if (action == "unknown")
                    return Refuse(r, "310", "TRANSACTION NOT SUPPORTED");
                if (action != "void" && action != "balance" && amount % 100 == 51)
                    return Refuse(r, "303", "DECLINED");

                switch (action)
                {
                    case "activate":
                        if (gift) return Refuse(r, "303", "CARD ALREADY ACTIVE");
                        _balances[card] = balance = amount;
                        gift = true;
                        break;
                    case "fund":
                        if (!gift) return Refuse(r, "303", "CARD NOT ACTIVE");
                        _balances[card] = balance += amount;
                        break;
                    case "balance":
                        if (!gift) return Refuse(r, "303", "CARD NOT ACTIVE");
                        amount = 0;
                        break;
                    case "purchase":
                        if (gift && amount > balance) return Refuse(r, "303", "INSUFFICIENT FUNDS");
                        if (gift) _balances[card] = balance -= amount;
                        break;
                    case "refund":
                        if (gift) _balances[card] = balance += amount;
                        break;
                    case "void":
                        Entry original = null;
                        foreach (var e in _journal)
                            if ((!string.IsNullOrEmpty(voidReference) && e.Key == voidReference) ||
                                (string.IsNullOrEmpty(voidReference) && !string.IsNullOrEmpty(voidInvoice) && e.Value.Invoice == voidInvoice))
                            {
                                original = e.Value;
                                _journal.Remove(e.Key);
                                break;
                            }
                        if (original == null) return Refuse(r, "12", "ORIGINAL TRANSACTION NOT FOUND");
                        card = original.Card;
                        amount = original.Amount;
                        gift = _balances.TryGetValue(card, out balance);
                        if (gift && original.Action == "activate") { _balances.Remove(card); balance = 0; }
                        else if (gift) _balances[card] = balance += original.Action == "purchase" ? amount : -amount;
                        break;
                }

                string reference = (++_sequence).ToString("D6") + DateTime.Now.ToString("HHmmss");
                if (action != "void" && action != "balance")
                    _journal[reference] = new Entry { Action = action, Card = card, Invoice = invoice, Amount = amount };
                r.ResponseCode = "0";
                r.Verbiage = "APPROVED";
                r.ApprovedAmount = amount.ToString(CultureInfo.InvariantCulture);
                r.AuthCode = _random.Next(100000, 1000000).ToString();
                r.TransactionReferenceNumber = reference;
                r.CardType = gift ? "GIFT" : card.StartsWith("5") ? "MC" : "VISA";
                r.CardNumber = new string('*', Math.Max(0, card.Length - 4)) + card.Substring(Math.Max(0, card.Length - 4));
                if (gift) r.CardBalance = balance.ToString(CultureInfo.InvariantCulture);
                r.TransDate = DateTime.Now.ToString("yyyyMMdd");
                r.TransTime = DateTime.Now.ToString("HHmmss");
                return r;
            }
        }

        static ProcessorResponseParam Refuse(ProcessorResponseParam r, string code, string text)
        {
            r.ResponseCode = code;
            r.Verbiage = text;
            r.ApprovedAmount = "0";
            return r;
        }
    }
}
