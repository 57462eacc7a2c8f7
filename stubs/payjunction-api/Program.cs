// Stand-in for the PayJunction-style smart-terminal REST API that processor 029 calls over HTTPS:
// POST /smartterminals/{terminal}/request-payment (form terminalId, amountBase[, action=REFUND]),
// GET /smartterminals/requests/{requestPaymentId} (IN_PROGRESS on the first poll, then COMPLETE
// with the transactionId), GET /transactions/{id}, PUT /transactions/{id} (status=VOID).
// Every call needs the X-PJ-Application-Key header and Basic credentials. Replies are JSON computed from the request:
// the approved amount is the requested one, approval code and transaction id are generated.
// Decline rule: an amount whose cents are 51 completes as a transaction with response.approved
// false, code "51", "Insufficient Funds". Errors ({"errors":[...]}): a missing application key,
// a terminalId or amountBase that is missing or not positive, an unknown transaction.
// Start: mono payjunction-api.exe [port]   (default 47029; HTTPS with localhost.pfx beside the exe)
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace StandIns
{
    /// <summary>
    /// Keeps all simulated payments in memory, in two maps guarded by one lock: a POST stores a
    /// pending record under a new GUID, the second poll of that GUID gives it an increasing integer
    /// id and files it in the transaction map, and later GET or PUT calls read or void it by that
    /// id. Ids start at 1001, because _nextId begins at 1000 and is incremented before use. Every
    /// request must first carry the application key header and an Authorization value starting
    /// "Basic ". Approval or decline is worked out only when Transaction renders a record, from the
    /// amount's cents. Nothing is saved, so all records are lost on restart.
    /// </summary>
    public class PayJunctionApi
    {
        class Trx { public int Id, Terminal, Polls; public decimal Amount; public string Action, Status, Approval, Created; }

        readonly object _lock = new object();
        readonly Dictionary<Guid, Trx> _requests = new Dictionary<Guid, Trx>();
        readonly Dictionary<int, Trx> _transactions = new Dictionary<int, Trx>();
        int _nextId = 1000;
        readonly Random _random = new Random();

        public static MiniHttp Start(int port, X509Certificate2 cert)
        {
            return new MiniHttp(port, cert, new PayJunctionApi().Handle);
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47029;
            string dir = Path.GetDirectoryName(typeof(PayJunctionApi).Assembly.Location);
            using (var http = Start(port, new X509Certificate2(Path.Combine(dir, "localhost.pfx"), "stand-in")))
            {
                Console.WriteLine("PayJunction API stand-in on https://localhost:" + http.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        static HttpResp Errors(int status, string message, string parameter, string type)
        {
            return new HttpResp(status, "application/json", "{\"errors\":[{\"message\":" + MiniHttp.J(message) + ",\"parameter\":" + MiniHttp.J(parameter) + ",\"type\":" + MiniHttp.J(type) + "}]}");
        }

        HttpResp Handle(HttpReq req)
        {
            if (string.IsNullOrEmpty(req.Header("X-PJ-Application-Key")))
                return Errors(401, "Application key is required", "X-PJ-Application-Key", "authentication");
            string auth = req.Header("Authorization") ?? "";
            if (!auth.StartsWith("Basic ") || auth.Trim().Length <= 6)
                return Errors(401, "Login and password are required", "Authorization", "authentication");
            string[] seg = req.Path.Trim('/').Split('/');
            var form = HttpReq.Fields(req.Body);
            lock (_lock)
            {
                if (req.Method == "POST" && seg.Length == 3 && seg[0] == "smartterminals" && seg[2] == "request-payment")
                {
                    int terminal; decimal amount; string v;
                    if (!form.TryGetValue("terminalId", out v) || !int.TryParse(v, out terminal) || terminal <= 0)
                        return Errors(400, "Terminal ID is required", "terminalId", "invalid");
                    if (!form.TryGetValue("amountBase", out v) || !decimal.TryParse(v, NumberStyles.Number, CultureInfo.InvariantCulture, out amount) || amount <= 0)
                        return Errors(400, "Amount must be greater than zero", "amountBase", "invalid");
                    var t = new Trx { Terminal = terminal, Amount = amount, Action = form.TryGetValue("action", out v) && v == "REFUND" ? "REFUND" : "CHARGE" };
                    Guid id = Guid.NewGuid();
                    _requests[id] = t;
                    return new HttpResp(200, "application/json", "{\"requestPaymentId\":\"" + id + "\"}");
                }
                if (req.Method == "GET" && seg.Length == 3 && seg[0] == "smartterminals" && seg[1] == "requests")
                {
                    Guid id; Trx t;
                    if (!Guid.TryParse(seg[2], out id) || !_requests.TryGetValue(id, out t))
                        return Errors(404, "Request not found", "requestPaymentId", "not_found");
                    // The terminal "reads the card" during the first poll; the transaction exists from the second.
                    if (++t.Polls < 2)
                        return new HttpResp(200, "application/json", "{\"status\":\"IN_PROGRESS\"}");
                    if (t.Id == 0)
                    {
                        t.Id = ++_nextId;
                        t.Created = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
                        t.Status = "CAPTURE";
                        t.Approval = _random.Next(100000, 999999).ToString();
                        _transactions[t.Id] = t;
                    }
                    return new HttpResp(200, "application/json", "{\"status\":\"COMPLETE\",\"transactionId\":" + t.Id + "}");
                }
                if (seg.Length == 2 && seg[0] == "transactions" && (req.Method == "GET" || req.Method == "PUT"))
                {
                    int id; Trx t;
                    if (!int.TryParse(seg[1], out id) || !_transactions.TryGetValue(id, out t))
                        return Errors(404, "Transaction not found", "transactionId", "not_found");
                    if (req.Method == "PUT")
                    {
                        string status;
                        if (!form.TryGetValue("status", out status) || status != "VOID")
                            return Errors(400, "Unsupported status", "status", "invalid");
                        t.Status = "VOID";
                    }
                    return new HttpResp(200, "application/json", Transaction(t));
                }
            }
            return Errors(404, "Resource not found", req.Path, "not_found");
        }

        static string Transaction(Trx t)
        {
            bool approved = (long)(t.Amount * 100) % 100 != 51;
            string amount = t.Amount.ToString("0.00", CultureInfo.InvariantCulture);
            return "{\"transactionId\":" + t.Id + ",\"uri\":\"/transactions/" + t.Id + "\",\"terminalId\":" + t.Terminal +
                ",\"action\":\"" + t.Action + "\",\"amountBase\":\"" + amount + "\",\"amountTip\":\"0.00\",\"amountTotal\":\"" + amount +
                "\",\"invoiceNumber\":\"\",\"method\":\"CHIP\",\"status\":\"" + (approved ? t.Status : "DECLINED") + "\",\"created\":\"" + t.Created + "\"" +
                ",\"response\":{\"approved\":" + (approved ? "true" : "false") + ",\"code\":\"" + (approved ? "00" : "51") + "\",\"message\":\"" +
                (approved ? "Approved" : "Insufficient Funds") + "\",\"processor\":{\"authorized\":" + (approved ? "true" : "false") +
                ",\"approvalCode\":\"" + (approved ? t.Approval : "") + "\"}}" +
                ",\"settlement\":{\"settled\":false,\"settlementId\":0},\"vault\":{\"type\":\"CARD\",\"accountType\":\"VISA\",\"lastFour\":\"1111\"}}";
        }
    }
}
