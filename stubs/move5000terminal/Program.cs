// Stand-in for the Move5000 payment terminal that processor 025 (Fendazo5000) drives, and for the two
// pay-at-table peers it talks to:
// - Cashier port (plain TCP, 2-byte big-endian length + JSON both ways): a request {"action":"PURCHASE"|
//   "REFUND"|"CORRECTION", "requestId", "transactionId", "data":{"order":{"totalAmount"},"amount",
//   "referenceNumber"}} gets a progress message (status 201, not completed), then the payment response:
//   status 207 approved for the requested amount with a generated auth number and reference, card VISA
//   ****4242, receipts. Decline rule: an amount ending in 51 cents gets status 450 (declined). A
//   CORRECTION of a reference this terminal did not approve gets 462; an amount of 0 or an unknown
//   action gets 463.
// - CLOUD host (TLS 1.2, certificate localhost.pfx beside the exe, the processor's gcserver must name
//   "localhost" and Mono must trust localhost.crt): same 2-byte framing; "authenticate" is answered 200
//   when apiToken and merchantId are set (else 401); each "echo" is logged ("ECHO <merchantId>") and
//   answered; table requests from stdin are sent to the connected processor.
// - LOCAL: table requests from stdin open a TCP connection to the processor's TablePay port.
// Start: move5000terminal.exe <cashierPort> [cloudPort]. Stdin commands (replies printed as "TABLEPAY <json>"):
//   local <port> getTables <server> | local <port> getTable <server> <tableId> | local <port> pay <server> <tableId> [tip]
//   cloud getTables <server> | cloud getTable <server> <tableId> | cloud pay <server> <tableId> [tip]
// "pay" reads the table (getTable), takes the card payment of its remaining amount at the terminal (same
// decline rule: "PAY declined", nothing is sent), then sends applyPayment and prints "PAY approved ...".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace Move5000TerminalStandIn
{
    static class Program
    {
        static readonly object Gate = new object();
        static readonly HashSet<string> Approved = new HashSet<string>();
        static readonly Dictionary<string, string> CloudReplies = new Dictionary<string, string>();
        static readonly Random Rng = new Random();
        static Stream _cloud;
        static int _reference = Environment.TickCount % 100000;

        static void Main(string[] args)
        {
            var cashier = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            cashier.Start();
            if (args.Length > 1)
            {
                var cloud = new TcpListener(IPAddress.Loopback, int.Parse(args[1]));
                new Thread(() =>
                {
                    // The cloud port (443) may be held for a while by another stand-in: keep trying.
                    for (DateTime until = DateTime.Now.AddMinutes(2); ; Thread.Sleep(500))
                        try { cloud.Start(); break; }
                        catch (SocketException) { if (DateTime.Now > until) throw; }
                    Console.WriteLine("cloud host listening on " + cloud.LocalEndpoint);
                    while (true) { TcpClient c = cloud.AcceptTcpClient(); new Thread(() => ServeCloud(c)) { IsBackground = true }.Start(); }
                }) { IsBackground = true }.Start();
            }
            new Thread(ReadCommands) { IsBackground = true }.Start();
            Console.WriteLine("move5000terminal listening");
            while (true)
            {
                TcpClient client = cashier.AcceptTcpClient();
                new Thread(() => ServeCashier(client)) { IsBackground = true }.Start();
            }
        }

        static void ServeCashier(TcpClient client)
        {
            using (client)
            {
                try
                {
                    Stream stream = client.GetStream();
                    JObject request = JObject.Parse(Read(stream));
                    string action = (string)request["action"], requestId = (string)request["requestId"];
                    int amount = (int?)request.SelectToken("data.order.totalAmount") ?? 0;
                    Write(stream, new JObject(new JProperty("requestId", requestId), new JProperty("status", "201"), new JProperty("statusDesc", "Processing"), new JProperty("completed", false)).ToString());
                    string status, desc, reference = string.Empty, auth = string.Empty;
                    lock (Gate)
                    {
                        if (action == "CORRECTION" && !Approved.Remove((string)request.SelectToken("data.referenceNumber") ?? string.Empty)) { status = "462"; desc = "Original transaction not found"; }
                        else if ((action != "PURCHASE" && action != "REFUND" && action != "CORRECTION") || amount <= 0) { status = "463"; desc = "Invalid request"; }
                        else if (amount % 100 == 51) { status = "450"; desc = "Declined"; }
                        else
                        {
                            status = "207"; desc = "Approved";
                            auth = Rng.Next(100000, 999999).ToString();
                            reference = "M5" + (++_reference).ToString("00000000");
                            if (action == "PURCHASE") Approved.Add(reference);
                        }
                    }
                    bool ok = status == "207";
                    string receipt = action + "\n" + "VISA ****4242\n" + "AMOUNT " + (amount / 100m).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) + "\n" + desc.ToUpperInvariant() + (ok ? "\nAUTH " + auth + "\nREF " + reference : "");
                    var response = new JObject(
                        new JProperty("requestId", requestId), new JProperty("idempotencyKey", (string)request["idempotencyKey"]),
                        new JProperty("transactionId", (string)request["transactionId"]), new JProperty("responseTimestamp", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")),
                        new JProperty("status", status), new JProperty("statusDesc", desc), new JProperty("completed", true),
                        new JProperty("data", new JObject(
                            new JProperty("payment", new JObject(
                                new JProperty("tenderType", "CREDIT"), new JProperty("approvedAmount", ok ? amount : 0), new JProperty("tipAmount", 0),
                                new JProperty("surcharge", 0), new JProperty("cashback", 0), new JProperty("signatureRequired", false),
                                new JProperty("card", new JObject(new JProperty("cardType", "VISA"), new JProperty("lastDigits", "4242"),
                                    new JProperty("authNumber", auth), new JProperty("referenceNumber", reference))))),
                            new JProperty("receipt", new JObject(new JProperty("cardholder", "CARDHOLDER COPY\n" + receipt), new JProperty("merchant", "MERCHANT COPY\n" + receipt))))));
                    Write(stream, response.ToString());
                }
                catch (Exception ex) when (ex is IOException || ex is SocketException) { }
            }
        }

        static void ServeCloud(TcpClient client)
        {
            try
            {
                var ssl = new SslStream(client.GetStream(), false);
                ssl.AuthenticateAsServer(new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "stand-in"), false, SslProtocols.Tls12, false);
                while (true)
                {
                    JObject message = JObject.Parse(Read(ssl));
                    string action = (string)message["action"];
                    if (action == "authenticate")
                    {
                        bool ok = !string.IsNullOrEmpty((string)message["apiToken"]) && !string.IsNullOrEmpty((string)message["merchantId"]);
                        Write(ssl, new JObject(new JProperty("action", "authenticate"), new JProperty("requestId", (string)message["requestId"]),
                            new JProperty("status", ok ? "200" : "401"), new JProperty("statusDesc", ok ? "Authenticated" : "Unauthorized")).ToString());
                        Console.WriteLine("AUTH " + (ok ? "200 " : "401 ") + (string)message["merchantId"]);
                        if (ok) _cloud = ssl;
                    }
                    else if (action == "echo")
                    {
                        Console.WriteLine("ECHO " + (string)message["merchantId"]);
                        Write(ssl, new JObject(new JProperty("action", "echo"), new JProperty("requestId", (string)message["requestId"]), new JProperty("status", "200")).ToString());
                    }
                    else
                        lock (CloudReplies) { CloudReplies[(string)message["requestId"] ?? string.Empty] = message.ToString(Newtonsoft.Json.Formatting.None); Monitor.PulseAll(CloudReplies); }
                }
            }
            catch (Exception ex) { Console.WriteLine("CLOUD closed " + ex.Message); }
        }

        static void ReadCommands()
        {
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] w = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                new Thread(() =>
                {
                    try { TablePay(w); }
                    catch (Exception ex) { Console.WriteLine("TABLEPAY error " + ex.Message); }
                }) { IsBackground = true }.Start();
            }
        }

        static void TablePay(string[] w)
        {
            bool local = w[0] == "local";
            Func<JObject, string> send = request => local ? SendLocal(int.Parse(w[1]), request) : SendCloud(request);
            string[] a = w.Skip(local ? 2 : 1).ToArray();
            string server = a[1], table = a.Length > 2 ? a[2] : string.Empty;
            if (a[0] != "pay")
            {
                Console.WriteLine("TABLEPAY " + send(Request(a[0], server, table, null)));
                return;
            }
            JObject read = JObject.Parse(send(Request("getTable", server, table, null)));
            int amount = (int?)read.SelectToken("data.table.masterCheck.remainingAmount") ?? 0, tip = a.Length > 3 ? int.Parse(a[3]) : 0;
            if ((string)read["status"] != "200" || amount <= 0) { Console.WriteLine("PAY nothing to pay " + read.ToString(Newtonsoft.Json.Formatting.None)); return; }
            if (amount % 100 == 51) { Console.WriteLine("PAY declined"); return; }
            string auth = Rng.Next(100000, 999999).ToString(), reference = "M5" + Interlocked.Increment(ref _reference).ToString("00000000");
            var payment = new JObject(new JProperty("paidAmount", amount + tip), new JProperty("tipAmount", tip), new JProperty("tenderType", "CREDIT"),
                new JProperty("card", new JObject(new JProperty("authNumber", auth), new JProperty("cardType", "VISA"), new JProperty("lastDigits", "4242"), new JProperty("referenceNumber", reference))));
            Console.WriteLine("PAY approved " + (amount + tip) + " tip " + tip + " auth " + auth);
            Console.WriteLine("TABLEPAY " + send(Request("applyPayment", server, table, payment)));
        }

        static JObject Request(string action, string server, string table, JObject payment)
        {
            var data = new JObject(new JProperty("server", new JObject(new JProperty("serverId", server))));
            if (action == "applyPayment") data.Add(new JProperty("check", new JObject(new JProperty("tableId", table))));
            else if (table.Length > 0) data.Add(new JProperty("tableId", table));
            if (payment != null) data.Add(new JProperty("payment", payment));
            return new JObject(new JProperty("terminalId", "M5000-01"), new JProperty("merchantId", "MERCH1"), new JProperty("apiVersion", "1.0"),
                new JProperty("requestId", Guid.NewGuid().ToString()), new JProperty("requestTimestamp", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")),
                new JProperty("action", action), new JProperty("session", "S" + Rng.Next(1000, 9999)), new JProperty("data", data));
        }

        static string SendLocal(int port, JObject request)
        {
            using (var client = new TcpClient("127.0.0.1", port))
            {
                Stream stream = client.GetStream();
                stream.ReadTimeout = 30000;
                Write(stream, request.ToString(Newtonsoft.Json.Formatting.None));
                return Read(stream);
            }
        }

        static string SendCloud(JObject request)
        {
            string id = (string)request["requestId"];
            lock (CloudReplies)
            {
                if (_cloud == null) throw new IOException("no processor connected");
                Write(_cloud, request.ToString(Newtonsoft.Json.Formatting.None));
                for (DateTime until = DateTime.Now.AddSeconds(30); !CloudReplies.ContainsKey(id); Monitor.Wait(CloudReplies, 200))
                    if (DateTime.Now > until) throw new TimeoutException("no reply to " + id);
                return CloudReplies[id];
            }
        }

        static string Read(Stream stream)
        {
            byte[] head = ReadExactly(stream, 2);
            return Encoding.ASCII.GetString(ReadExactly(stream, head[0] << 8 | head[1]));
        }

        static void Write(Stream stream, string json)
        {
            byte[] payload = Encoding.ASCII.GetBytes(json);
            byte[] frame = new byte[payload.Length + 2];
            frame[0] = (byte)(payload.Length >> 8);
            frame[1] = (byte)payload.Length;
            payload.CopyTo(frame, 2);
            lock (stream) { stream.Write(frame, 0, frame.Length); stream.Flush(); }
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) throw new IOException("closed after " + read + " of " + count);
            return buffer;
        }
    }
}
