// Stand-in for the cloud payment gateway that processor 002 (CT PAX) calls over HTTPS:
// POST /v1/purchase, /v1/refund, /v1/void, /v1/closeBatch with the form body
// "auth-api-key=<key>&payload=<base64 of fixed-width k=v&k=v>", answered with JSON.
// It computes each reply from the request: the approved amount is the requested one, the invoice
// number is echoed, an authorization number and a transaction number are generated, voids find
// the original by invoice and transaction number, and batch close totals the open batch.
// Decline rule (by the cents of the amount): ..51 -> returnCode "05" DECLINED;
// ..52 -> "P270" (cancelled on the terminal); ..53 -> "P354" (terminal timeout).
// An empty auth-api-key -> returnCode "99"; an unknown original on void -> "96".
// Start: mono ctpax-gateway.exe [port]   (default 47002; HTTPS with localhost.pfx beside the exe)
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace StandIns
{
    public class CtPaxGateway
    {
        class Trx { public string Invoice, Number, Amount; public bool Refund, Voided; }

        readonly object _lock = new object();
        readonly List<Trx> _batch = new List<Trx>();
        int _batchNumber = 1, _sequence = 0;
        readonly Random _random = new Random();

        public static MiniHttp Start(int port, X509Certificate2 cert)
        {
            var gw = new CtPaxGateway();
            return new MiniHttp(port, cert, gw.Handle);
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47002;
            string dir = Path.GetDirectoryName(typeof(CtPaxGateway).Assembly.Location);
            using (var http = Start(port, new X509Certificate2(Path.Combine(dir, "localhost.pfx"), "stand-in")))
            {
                Console.WriteLine("CT PAX gateway stand-in on https://localhost:" + http.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        HttpResp Handle(HttpReq req)
        {
            if (req.Method != "POST" || !req.Path.StartsWith("/v1/"))
                return new HttpResp(404, "application/json", "{\"returnCode\":\"404\",\"errorDescription\":\"Unknown resource\"}");
            // The base64 payload is sent raw (not URL-encoded): take everything after "payload=".
            string key = "", payload = "";
            int p = req.Body.IndexOf("payload=");
            if (p >= 0) payload = req.Body.Substring(p + 8);
            foreach (var kv in req.Body.Substring(0, p < 0 ? req.Body.Length : p).Split('&'))
                if (kv.StartsWith("auth-api-key=")) key = kv.Substring(13);
            var f = new Dictionary<string, string>();
            string text = Encoding.UTF8.GetString(Convert.FromBase64String(payload));
            Console.WriteLine("{0} payload: {1}", req.Path, text);
            foreach (string kv in text.Split('&'))
            {
                int i = kv.IndexOf('=');
                if (i > 0) f[kv.Substring(0, i)] = kv.Substring(i + 1);
            }
            if (key.Length == 0)
                return Reply("99", "INVALID API KEY", null);

            lock (_lock)
            {
                switch (req.Path)
                {
                    case "/v1/purchase":
                    case "/v1/refund":
                        return Sale(f, req.Path == "/v1/refund");
                    case "/v1/void":
                        return Void(f);
                    case "/v1/closeBatch":
                        return CloseBatch(f);
                    default:
                        return new HttpResp(404, "application/json", "{\"returnCode\":\"404\",\"errorDescription\":\"Unknown operation\"}");
                }
            }
        }

        static string Get(Dictionary<string, string> f, string k) { string v; return f.TryGetValue(k, out v) ? v.Trim() : ""; }

        HttpResp Sale(Dictionary<string, string> f, bool refund)
        {
            string amount = Get(f, "Amount").PadLeft(11, '0');
            long cents;
            if (!long.TryParse(amount, out cents) || cents <= 0)
                return Reply("P101", "INVALID AMOUNT", null);
            switch (cents % 100)
            {
                case 51: return Reply("05", "DECLINED", null);
                case 52: return Reply("P270", "CANCELLED BY CARDHOLDER", null);
                case 53: return Reply("P354", "TIMEOUT ON TERMINAL", null);
            }
            var t = new Trx { Invoice = Get(f, "InvoiceNumber").PadLeft(12, '0'), Number = (++_sequence).ToString("D12"), Amount = amount, Refund = refund };
            _batch.Add(t);
            return Approve(t);
        }

        HttpResp Void(Dictionary<string, string> f)
        {
            string inv = Get(f, "OriginalInvoiceNumber").PadLeft(12, '0'), num = Get(f, "OriginalTransactionNumber").PadLeft(12, '0');
            Trx t = _batch.Find(x => x.Invoice == inv && x.Number == num && !x.Voided);
            if (t == null)
                return Reply("96", "ORIGINAL TRANSACTION NOT FOUND", null);
            t.Voided = true;
            return Approve(t);
        }

        HttpResp Approve(Trx t)
        {
            DateTime now = DateTime.Now;
            var extra = new StringBuilder();
            // The card fields are fixed here: every approval, whether a purchase, a refund or a
            // void, reports the same Visa card, masked number, AID, label and CVM result, while a
            // real host reports the card that was actually presented.
            extra.Append(",\"accountType\":\" \",\"cardType\":\"V\",\"cardNumber\":\"************1111\"");
            extra.Append(",\"amount\":\"").Append(t.Amount).Append("\",\"invoiceNumber\":\"").Append(t.Invoice).Append('"');
            extra.Append(",\"authorizationNumber\":\"").Append(_random.Next(100000, 999999)).Append('"');
            extra.Append(",\"transactionNumber\":\"").Append(t.Number).Append('"');
            extra.Append(",\"batchNumber\":\"").Append(_batchNumber.ToString("D4")).Append('"');
            extra.Append(",\"trxDate\":\"").Append(now.ToString("MMddyyyy")).Append("\",\"trxTime\":\"").Append(now.ToString("HHmmss")).Append('"');
            extra.Append(",\"trxMethod\":\"C\",\"emvAID\":\"A0000000031010\",\"emvLabel\":\"VISA CREDIT\",\"cvmResults\":\"1E0300\",\"languageCode\":\"E\"");
            return Reply("00", null, extra.ToString(), "APPROVED");
        }

        HttpResp CloseBatch(Dictionary<string, string> f)
        {
            if (Get(f, "MerchantNumber").Length == 0)
                return new HttpResp(200, "application/json", "{\"operationStatus\":\"01\",\"errorDescription\":\"UNKNOWN MERCHANT\",\"totalAmount\":\"00000000000\"}");
            long total = 0;
            foreach (Trx t in _batch)
                if (!t.Voided) total += (t.Refund ? -1 : 1) * long.Parse(t.Amount);
            string batch = _batchNumber.ToString("D4");
            _batch.Clear();
            _batchNumber++;
            return new HttpResp(200, "application/json", "{\"operationStatus\":\"00\",\"batchNumber\":\"" + batch + "\",\"totalAmount\":\"" +
                (total < 0 ? "-" + (-total).ToString("D11") : total.ToString("D11")) + "\"}");
        }

        static HttpResp Reply(string code, string error, string extra, string display = null)
        {
            return new HttpResp(200, "application/json", "{\"returnCode\":\"" + code + "\"" +
                (error != null ? ",\"errorDescription\":" + MiniHttp.J(error) : "") +
                (display != null ? ",\"terminalDisp\":" + MiniHttp.J(display) : "") + (extra ?? "") + "}");
        }
    }
}
