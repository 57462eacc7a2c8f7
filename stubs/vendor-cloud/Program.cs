// Stand-in for the vendor's cloud services that the payment service (033) reaches over HTTPS on port 443 (both names
// are pointed at this machine in /etc/hosts; one server because both use port 443; vendor-cloud.pfx is a self-signed
// certificate for both names, vendor-cloud.crt the one to trust):
//   posting.vendor.example   POST /merchanttransactionpostingservice/transactionpostingservice/transaction
//       a TransactionResult as JSON (TCPClientReq.PostTransactionToDalnetoTrans), headers X-AUTH-RENVOLIA-API and
//       X-AUTH-RENVOLIA-CLIENTID. Each accepted posting is kept (in memory, and one JSON line in posted.jsonl beside the
//       program) and answered 200 {"accepted":n} with its number. Refused: no API key header -> 401; a body that is not a
//       JSON object, or one without its Source or with an AmountApproved below 0 -> 400 (the posting is not kept).
//   services.vendor.example  GET /api/config/{clientId}/giftcardprovider  (98/85, parse a gift card from track data)
//       answers the gift-card provider configured for the client as plain text. Configuration: arguments
//       "<clientId>=<PROVIDER>". Refused: no API key header -> 401; a client without a provider -> 404.
// Start: mono vendor-cloud.exe [port] [clientId=PROVIDER ...]   (default port 443)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace StandIns
{
    public class VendorCloud
    {
        const string PostingPath = "/merchanttransactionpostingservice/transactionpostingservice/transaction";
        readonly List<JObject> _posted = new List<JObject>();
        readonly Dictionary<string, string> _giftCardProviders = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        readonly string _journal;

        public VendorCloud(string journal, IEnumerable<string> providers)
        {
            _journal = journal;
            foreach (string kv in providers)
            {
                int i = kv.IndexOf('=');
                if (i > 0) _giftCardProviders[kv.Substring(0, i)] = kv.Substring(i + 1);
            }
        }

        /// <summary>The postings kept so far, oldest first.</summary>
        public JObject[] Posted
        {
            get { lock (_posted) return _posted.ToArray(); }
        }

        public static MiniHttp Start(int port, VendorCloud cloud)
        {
            string dir = Path.GetDirectoryName(typeof(VendorCloud).Assembly.Location);
            return new MiniHttp(port, new X509Certificate2(Path.Combine(dir, "vendor-cloud.pfx"), "stand-in"), cloud.Handle);
        }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 443;
            string dir = Path.GetDirectoryName(typeof(VendorCloud).Assembly.Location);
            using (Start(port, new VendorCloud(Path.Combine(dir, "posted.jsonl"), args.Skip(1))))
            {
                Console.WriteLine("Vendor cloud stand-in on port " + port + " (https)");
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public HttpResp Handle(HttpReq req)
        {
            if (string.IsNullOrEmpty(req.Header("X-AUTH-RENVOLIA-API")))
                return new HttpResp(401, "text/plain", "Unauthorized");
            if (req.Method == "POST" && req.Path == PostingPath)
                return Post(req);
            string[] parts = req.Path.Split('/');
            if (req.Method == "GET" && parts.Length == 5 && parts[1] == "api" && parts[2] == "config" && parts[4] == "giftcardprovider")
            {
                string provider;
                return _giftCardProviders.TryGetValue(parts[3], out provider)
                    ? new HttpResp(200, "text/plain", provider)
                    : new HttpResp(404, "text/plain", "No gift card provider for client " + parts[3]);
            }
            return new HttpResp(404, "text/plain", "Not found");
        }

        HttpResp Post(HttpReq req)
        {
            JObject posting;
            try
            {
                posting = JsonConvert.DeserializeObject(req.Body) as JObject;
            }
            catch (JsonException)
            {
                posting = null;
            }
            if (posting == null || posting["Source"] == null || ((long?)posting["AmountApproved"] ?? 0) < 0)
                return new HttpResp(400, "text/plain", "Not a transaction result");
            posting["ReceivedClientId"] = req.Header("X-AUTH-RENVOLIA-CLIENTID") ?? "";
            int count;
            lock (_posted)
            {
                _posted.Add(posting);
                count = _posted.Count;
                if (_journal != null) File.AppendAllText(_journal, posting.ToString(Formatting.None) + Environment.NewLine);
            }
            return new HttpResp(200, "application/json", "{\"accepted\":" + count + "}");
        }
    }
}
