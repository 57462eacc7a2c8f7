// Stand-in for a restaurant POS as the service's TablePay connectors (033 ca/renvolia/POS/ThirdPartyPOS) reach it.
// One process keeps one set of open checks (in memory, seeded below) and serves it over the interfaces named on
// its command line:  restaurant-pos.exe [stdip=<port>] [ncc=<port>] [filedrop=<folder>] [maitred=<folder>]
//   stdip     POS_StandardIP ("PTREE"): <POSRequest> XML over TCP, answered with <POSResponse> XML (Tables/Checks;
//             PrintReceipt adds each check's receipt text).
//   ncc       POS_NCCTableside ("NCC"): <REQUEST> XML over TCP (ListTables, RecallTable, RecallCheck, Payment),
//             answered with <RESPONSE> (ResultCode, LIST of ITEMs or Amount).
//   filedrop  POS_StandardFileDrop ("PT_STD_FD"): RPTTnnnnnn.xml (<POSRequest>) -> APTTnnnnnn.xml (<PTTRequest>).
//   maitred   POS_MaitreD ("MAITRED"): RPTTnnnnnn.xml (<MaitreD> InvoiceByTable/Payment/InvoiceRelease) -> APTTnnnnnn.xml.
//   pat       POS_IngenicoPAT ("INGENICO", message type 1): 5-digit length + <POSRequest> (Ident ttype 45 query,
//             46 payment; POSDefaultInfo server/table/check; Payment pamt/tamt in cents) over TCP, or over TLS when a
//             certificate is given (pat=<port>:<pfx>:<password>); answered with 5-digit length + <POSResponse> (Checks:
//             amt without tax, tax, chkno, tableno in cents).
//   pixel     POS_JalsaLixLORVIRIX ("PIXEL"): the JalsaLix POS's Pixel XML over TCP (<Request>... answered with
//             <Response>..., several on one connection). This one has no tables of its own: each request is answered
//             by the JalsaLix stand-in (stubs/jalsalix-pos, out/stubs/jalsalix-pos/JalsaLixPOS.exe, its checks and rules).
// A payment reduces the check's balance; a check paid in full is closed and no longer listed.
// Decline rules: unknown server or check/table -> not found; check 3003 is open at another station (locked) and
// payments to it are refused; a payment larger than the balance is refused.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace RestaurantPosStandIn
{
    /// <summary>
    /// Keeps four seeded checks in memory and serves them over several wire formats, each started
    /// by one name=value argument in Main as a loopback TCP listener or a folder poller. The TCP
    /// transports read bytes until the text parses as XML, and the folder poller swaps each RPTT
    /// request file for an APTT answer. The protocol handlers lock Checks, select unclosed,
    /// unlocked checks through Open and post payments through Pay, turning its refusal reason into
    /// their own error codes. Log is locked separately from Checks. Dispose sets stopping and stops
    /// the listeners; the folder threads end on their next pass.
    /// </summary>
    public class RestaurantPos : IDisposable
    {
        public class Check { public string Number, Server, Table, Label, LockedBy = ""; public int Amount, Tax, Paid; public bool Closed; public int Balance { get { return Amount - Paid; } } }

        static readonly string[] Servers = { "11", "12" };
        public readonly List<Check> Checks = new List<Check>
        {
            new Check { Number = "3001", Server = "11", Table = "21", Label = "Window 21", Amount = 4250, Tax = 489 },
            new Check { Number = "3002", Server = "11", Table = "21", Label = "Window 21", Amount = 1800, Tax = 207 },
            new Check { Number = "3003", Server = "11", Table = "22", Label = "Bar 22", Amount = 3000, Tax = 345, LockedBy = "STATION2" },
            new Check { Number = "3004", Server = "12", Table = "23", Label = "Patio 23", Amount = 6000, Tax = 690 },
        };
        public readonly List<string> Log = new List<string>();
        readonly List<TcpListener> listeners = new List<TcpListener>();
        readonly List<FileSystemWatcher> watchers = new List<FileSystemWatcher>();
        volatile bool stopping;

        static void Main(string[] args)
        {
            RestaurantPos pos = new RestaurantPos();
            foreach (string arg in args)
            {
                string[] kv = arg.Split(new[] { '=' }, 2);
                switch (kv[0])
                {
                    case "stdip": pos.ServeTcp(int.Parse(kv[1]), pos.StandardIP); break;
                    case "ncc": pos.ServeTcp(int.Parse(kv[1]), pos.Ncc); break;
                    case "filedrop": pos.ServeFolder(kv[1], pos.StandardFileDrop); break;
                    case "maitred": pos.ServeFolder(kv[1], pos.MaitreD); break;
                    case "pat":
                        string[] pat = kv[1].Split(new[] { ':' }, 3);
                        pos.ServePat(int.Parse(pat[0]), pat.Length == 3 ? new System.Security.Cryptography.X509Certificates.X509Certificate2(pat[1], pat[2]) : null);
                        break;
                    case "pixel": pos.ServePixel(int.Parse(kv[1]), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "jalsalix-pos", "JalsaLixPOS.exe")); break;
                    default: Console.Error.WriteLine("usage: restaurant-pos.exe [stdip=<port>] [ncc=<port>] [filedrop=<folder>] [maitred=<folder>] [pat=<port>[:<pfx>:<password>]] [pixel=<port>]"); return;
                }
            }
            Console.WriteLine("restaurant-pos ready; Enter stops it");
            Console.ReadLine();
            pos.Dispose();
        }

        // ---- transports ----

        public int ServeTcp(int port, Func<string, string> handler)
        {
            return ServeTcp(port, handler, null);
        }

        /// <summary>handler answers one request per connection; session answers each request of a connection in turn.</summary>
        int ServeTcp(int port, Func<string, string> handler, Func<string, string> session)
        {
            return Listen(port, client => { if (session != null) Session(client, session); else Exchange(client, handler); });
        }

        /// <summary>Listens on port (0: a free one) and serves each connection on the thread pool; returns the port.</summary>
        int Listen(int port, Action<TcpClient> serve)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            listeners.Add(listener);
            new Thread(() =>
            {
                while (!stopping)
                {
                    TcpClient client;
                    try { client = listener.AcceptTcpClient(); } catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => serve(client));
                }
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        void Exchange(TcpClient client, Func<string, string> handler)
        {
            using (client)
            {
                client.ReceiveTimeout = 5000;
                StringBuilder text = new StringBuilder();
                byte[] buffer = new byte[4096];
                try
                {
                    do
                    {
                        int n = client.Client.Receive(buffer);
                        if (n == 0) break;
                        text.Append(Encoding.UTF8.GetString(buffer, 0, n));
                    } while (!IsWhole(text.ToString()));
                    string reply = handler(text.ToString());
                    if (reply != null) client.Client.Send(Encoding.UTF8.GetBytes(reply));
                    client.Client.Shutdown(SocketShutdown.Send);
                }
                catch (Exception ex) { lock (Log) Log.Add("error " + ex.Message); }
            }
        }

        /// <summary>Serves the Pixel XML of the JalsaLix stand-in (its PixelPTE class, loaded from jalsaLixExe) over TCP.</summary>
        public int ServePixel(int port, string jalsaLixExe)
        {
            string installDir = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(jalsaLixExe), "..", ".."));
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                string candidate = Path.Combine(installDir, new System.Reflection.AssemblyName(e.Name).Name + ".exe");
                return File.Exists(candidate) ? System.Reflection.Assembly.LoadFrom(candidate) : null;
            };
            object pte = System.Reflection.Assembly.LoadFrom(jalsaLixExe).CreateInstance("JalsaLixPOS.PixelPTE");
            System.Reflection.MethodInfo process = pte.GetType().GetMethod("ProcessRequest");
            return ServeTcp(port, null, request =>
            {
                lock (Log) Log.Add("pixel " + request);
                return (string)process.Invoke(pte, new object[] { request });
            });
        }

        void Session(TcpClient client, Func<string, string> session)
        {
            using (client)
            {
                StringBuilder text = new StringBuilder();
                byte[] buffer = new byte[4096];
                try
                {
                    int n;
                    while (!stopping && (n = client.Client.Receive(buffer)) > 0)
                    {
                        text.Append(Encoding.UTF8.GetString(buffer, 0, n));
                        if (!IsWhole(text.ToString().Trim())) continue;
                        client.Client.Send(Encoding.UTF8.GetBytes(session(text.ToString().Trim())));
                        text.Length = 0;
                    }
                }
                catch (Exception ex) { lock (Log) Log.Add("error " + ex.Message); }
            }
        }

        /// <summary>The Ingenico PAT interface: one length-prefixed request per connection, over TLS when certificate is set.</summary>
        public int ServePat(int port, System.Security.Cryptography.X509Certificates.X509Certificate2 certificate)
        {
            return Listen(port, client =>
            {
                using (client)
                {
                    try
                    {
                        Stream stream = client.GetStream();
                        if (certificate != null)
                        {
                            System.Net.Security.SslStream ssl = new System.Net.Security.SslStream(stream, false, (a, b, c, d) => true);
                            ssl.AuthenticateAsServer(certificate, false, System.Security.Authentication.SslProtocols.Tls12 | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls, false);
                            stream = ssl;
                        }
                        int length = int.Parse(Encoding.ASCII.GetString(ReadExactly(stream, 5)));
                        string reply = Pat(Encoding.UTF8.GetString(ReadExactly(stream, length)));
                        byte[] body = Encoding.UTF8.GetBytes(reply.Length.ToString().PadLeft(5, '0') + reply);
                        stream.Write(body, 0, body.Length);
                        stream.Flush();
                        Thread.Sleep(200);
                    }
                    catch (Exception ex) { lock (Log) Log.Add("error " + ex.Message); }
                }
            });
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            byte[] buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
            {
                if ((n = stream.Read(buffer, read, count - read)) == 0) throw new EndOfStreamException();
            }
            return buffer;
        }

        static string Value(XElement e, string name)
        {
            if (e == null) return "";
            XAttribute a = e.Attribute(name);
            return a != null ? a.Value : El(e, name);
        }

        public string Pat(string text)
        {
            XElement req = XElement.Parse(text.Substring(text.IndexOf('<')));
            XElement info = req.Element("POSDefaultInfo");
            string server = Value(info, "server"), table = Value(info, "table"), check = Value(info, "check");
            lock (Checks)
            {
                lock (Log) Log.Add("pat " + Value(req.Element("Ident"), "ttype") + " server " + server + " table " + table + " check " + check);
                XElement answer = new XElement("POSResponse", new XElement("Ident", new XAttribute("termserialno", Value(req.Element("Ident"), "termserialno"))));
                if (Value(req.Element("Ident"), "ttype") == "46")
                {
                    Check paid;
                    string refused = Pay(check, Cents(Value(req.Element("Payment"), "pamt"), false), "", out paid);
                    answer.Add(new XElement("POSDefaultInfo", new XAttribute("res", refused == null ? "0" : "1"), new XAttribute("rtext", refused ?? "OK"), new XAttribute("server", server)));
                    return answer.ToString(SaveOptions.DisableFormatting);
                }
                bool knownServer = server == "0" || Servers.Contains(server);
                answer.Add(new XElement("POSDefaultInfo", new XAttribute("res", knownServer ? "0" : "831"), new XAttribute("rtext", knownServer ? "OK" : "Server not found"), new XAttribute("server", server)));
                if (knownServer)
                {
                    answer.Add(new XElement("Checks", Open(server == "0" ? null : server, table, check).Select(c => new XElement("Check",
                        new XAttribute("amt", c.Balance - Math.Min(c.Tax, c.Balance)), new XAttribute("tax", Math.Min(c.Tax, c.Balance)), new XAttribute("chkno", c.Number),
                        new XAttribute("tableno", c.Table), new XAttribute("tablename", c.Label)))));
                }
                return answer.ToString(SaveOptions.DisableFormatting);
            }
        }

        static bool IsWhole(string xml)
        {
            try { XElement.Parse(xml); return true; } catch (Exception) { return false; }
        }

        public void ServeFolder(string folder, Func<string, string> handler)
        {
            Directory.CreateDirectory(folder);
            new Thread(() =>
            {
                while (!stopping)
                {
                    foreach (string file in Directory.GetFiles(folder, "RPTT*.xml"))
                    {
                        string text;
                        try { text = File.ReadAllText(file); File.Delete(file); } catch (IOException) { continue; }
                        string reply = handler(text);
                        if (reply == null) continue;
                        string answer = Path.Combine(folder, "A" + Path.GetFileName(file).Substring(1));
                        File.WriteAllText(answer + ".tmp", reply);
                        File.Move(answer + ".tmp", answer);
                    }
                    Thread.Sleep(50);
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            stopping = true;
            foreach (TcpListener l in listeners) l.Stop();
        }

        // ---- the POS itself ----

        IEnumerable<Check> Open(string server, string table, string check)
        {
            return Checks.Where(c => !c.Closed && c.LockedBy == ""
                && (string.IsNullOrEmpty(server) || c.Server == server)
                && (string.IsNullOrEmpty(table) || table == "0" || c.Table == table)
                && (string.IsNullOrEmpty(check) || check == "0" || c.Number == check));
        }

        /// <summary>Applies a payment (cents); answers null when accepted, else the reason.</summary>
        string Pay(string checkNumber, int amount, string station, out Check check)
        {
            check = Checks.FirstOrDefault(c => c.Number == checkNumber);
            if (check == null) return "notfound";
            if (check.Closed) return "settled";
            if (check.LockedBy != "" && check.LockedBy != station) return "locked";
            if (amount <= 0 || amount > check.Balance) return "amount";
            lock (Log) Log.Add("payment " + checkNumber + " " + amount);
            check.Paid += amount;
            if (check.Balance == 0) { check.Closed = true; check.LockedBy = ""; }
            lock (Log) Log.Add("paid " + checkNumber + " " + amount + " balance " + check.Balance);
            return null;
        }

        static int Cents(string dollarsOrCents, bool dollars)
        {
            decimal v = decimal.Parse(string.IsNullOrWhiteSpace(dollarsOrCents) ? "0" : dollarsOrCents, CultureInfo.InvariantCulture);
            return (int)Math.Round(dollars ? v * 100 : v);
        }

        static string Dollars(int cents) { return (cents / 100m).ToString("0.00", CultureInfo.InvariantCulture); }

        static string El(XElement e, string name) { XElement x = e.Element(name); return x == null ? "" : x.Value.Trim(); }

        // Standard IP: POSRequest in, POSResponse out (ErrorCode values of the TablePay ResultCodes).
        public string StandardIP(string text)
        {
            XElement req = XElement.Parse(text);
            lock (Checks)
            {
                lock (Log) Log.Add("stdip " + El(req, "TransactionCode") + " server " + El(req, "Server") + " table " + El(req, "Table") + " check " + El(req, "Check"));
                string server = El(req, "Server"), table = El(req, "Table"), check = El(req, "Check");
                switch (El(req, "TransactionCode"))
                {
                    case "PostPaymentToPOS":
                        XElement resp = req.Element("PaymentResponse");
                        int amount = Cents(resp == null ? "0" : resp.Descendants("ProcessAmt").Select(x => x.Value).FirstOrDefault(), false);
                        Check paid;
                        switch (Pay(check, amount, "", out paid))
                        {
                            case null: return PosResponse(0, "PAYMENT POSTED", null);
                            case "notfound": return PosResponse(10, "Check not found", null);
                            case "settled": return PosResponse(11, "Check settled", null);
                            case "locked": return PosResponse(13, "Check open at " + paid.LockedBy, null);
                            default: return PosResponse(501, "Payment exceeds balance", null);
                        }
                    case "CheckCancel":
                        return PosResponse(0, "", null);
                    default:
                        if (!string.IsNullOrEmpty(server) && !Servers.Contains(server)) return PosResponse(30, "Server not found", null);
                        Check locked = Checks.FirstOrDefault(c => c.Number == check && c.LockedBy != "" && !c.Closed);
                        if (locked != null) return PosResponse(13, "Check open at " + locked.LockedBy, null);
                        List<Check> found = Open(server, table, check).ToList();
                        if (found.Count == 0) return PosResponse(!string.IsNullOrEmpty(check) && check != "0" ? 10 : !string.IsNullOrEmpty(table) ? 40 : 31, "No open checks", null);
                        return PosResponse(0, "", found, El(req, "TransactionCode") == "PrintReceipt");
                }
            }
        }

        static string PosResponse(int code, string message, List<Check> checks, bool receipts = false)
        {
            XElement r = new XElement("POSResponse", new XElement("ErrorCode", code), new XElement("ErrorMessage", message));
            if (checks != null)
            {
                r.Add(new XElement("Tables", checks.GroupBy(c => c.Table).Select(t => new XElement("Table",
                    new XElement("Number", t.Key), new XElement("Label", t.First().Label), new XElement("Server", t.First().Server),
                    new XElement("Checks", t.Select(c => new XElement("Check", new XElement("Number", c.Number), new XElement("Amount", c.Balance),
                        new XElement("TaxAmount", c.Tax), new XElement("ServerNumber", c.Server), new XElement("TableNumber", c.Table), new XElement("TableLabel", c.Label),
                        receipts ? new XElement("Receipt", "CHECK " + c.Number + " TABLE " + c.Table + " SERVER " + c.Server + " BALANCE " + Dollars(c.Balance)) : null)))))));
            }
            return r.ToString(SaveOptions.DisableFormatting);
        }

        // NCC Tableside: ResultCode 0 OK, -1 invalid user, -2 check/table not found, -3 recalled on another device, -4 invalid operation.
        public string Ncc(string text)
        {
            XElement req = XElement.Parse(text);
            lock (Checks)
            {
                string op = El(req, "Operation"), server = El(req, "OperatorID");
                lock (Log) Log.Add("ncc " + op + " operator " + server);
                if (!Servers.Contains(server)) return NccResponse(-1, null);
                switch (op)
                {
                    case "ListTables":
                        return NccResponse(0, new XElement("LIST", Open(server, null, null).Select(c => new XElement("ITEM", new XElement("Table", c.Table), new XElement("Check", c.Number), new XElement("Amount", Dollars(c.Balance)), new XElement("CustomerName", c.Label)))));
                    case "RecallTable":
                        List<Check> onTable = Open(null, El(req, "Table"), null).ToList();
                        if (onTable.Count == 0) return NccResponse(-2, null);
                        return NccResponse(0, new XElement("LIST", onTable.Select(c => new XElement("ITEM", new XElement("Check", c.Number), new XElement("Amount", Dollars(c.Balance)), new XElement("CustomerName", c.Label)))));
                    case "RecallCheck":
                        Check recalled = Checks.FirstOrDefault(c => c.Number == El(req, "CheckNumber") && !c.Closed);
                        if (recalled == null) return NccResponse(-2, null);
                        if (recalled.LockedBy != "") return NccResponse(-3, null);
                        return NccResponse(0, new XElement("Amount", Dollars(recalled.Balance)));
                    case "Payment":
                        int code = 0;
                        foreach (XElement item in req.Descendants("ITEM"))
                        {
                            Check paid;
                            string refused = Pay(El(req, "CheckNumber"), Cents(El(item, "Amount"), true), "", out paid);
                            code = refused == null ? code : refused == "notfound" || refused == "settled" ? -2 : refused == "locked" ? -3 : -4;
                        }
                        Check after = Checks.FirstOrDefault(c => c.Number == El(req, "CheckNumber"));
                        return NccResponse(code, new XElement("BalanceDue", Dollars(after == null ? 0 : after.Balance)));
                    default:
                        return NccResponse(-4, null);
                }
            }
        }

        static string NccResponse(int code, XElement content)
        {
            return new XElement("RESPONSE", new XElement("ResultCode", code), new XElement("Result", code == 0 ? "OK" : "ERROR"), content).ToString(SaveOptions.DisableFormatting);
        }

        // Standard file drop: the answer names one check (the first open one that matches) and its amount in dollars.
        public string StandardFileDrop(string text)
        {
            XElement req = XElement.Parse(text);
            lock (Checks)
            {
                lock (Log) Log.Add("filedrop " + El(req, "TransactionCode") + " check " + El(req, "Check"));
                XElement answer = new XElement("PTTRequest", new XElement("TransactionCode", "Query"));
                if (El(req, "TransactionCode") == "PostPaymentToPOS")
                {
                    XElement resp = req.Element("PaymentResponse");
                    Check paid;
                    string refused = Pay(El(req, "Check"), Cents(resp == null ? "0" : resp.Descendants("ProcessAmt").Select(x => x.Value).FirstOrDefault(), false), "", out paid);
                    answer.Add(new XElement("ErrorCode", refused == null ? 0 : 10), new XElement("CheckNumber", El(req, "Check")));
                    return answer.ToString(SaveOptions.DisableFormatting);
                }
                Check found = Open(El(req, "Server"), El(req, "Table"), El(req, "Check")).FirstOrDefault();
                answer.Add(new XElement("ErrorCode", found == null ? 10 : 0));
                if (found != null)
                {
                    answer.Add(new XElement("Checks", new XElement("Check", new XElement("CheckAmount", Dollars(found.Balance)), new XElement("CheckNumber", found.Number))),
                        new XElement("ServerNumber", found.Server), new XElement("TableNumber", found.Table));
                }
                return answer.ToString(SaveOptions.DisableFormatting);
            }
        }

        // Maitre'D: ErrorCode 0 OK, 1 invoice not found, 2 already paid, 4 invoice in use, 5 unknown waiter, 9 amount refused.
        public string MaitreD(string text)
        {
            XElement req = XElement.Parse(text);
            lock (Checks)
            {
                string code = El(req, "TransactionCode"), waiter = El(req, "WaiterNumber"), invoice = El(req, "InvoiceNumber");
                lock (Log) Log.Add("maitred " + code + " invoice " + invoice + " table " + El(req, "TableNumber"));
                if (code == "InvoiceRelease")
                {
                    Check released = Checks.FirstOrDefault(c => c.Number == invoice && c.LockedBy == El(req, "DeviceID"));
                    if (released != null) released.LockedBy = "";
                    return null;
                }
                XElement answer = new XElement("MaitreD", new XElement("TransactionCode", code));
                int error = 0;
                if (!Servers.Contains(waiter)) error = 5;
                else if (code == "Payment")
                {
                    XElement pay = req.Element("Payment");
                    Check paid;
                    string refused = Pay(invoice, Cents(El(pay, "PaymentAmount"), true), El(req, "DeviceID"), out paid);
                    error = refused == null ? 0 : refused == "notfound" ? 1 : refused == "settled" ? 2 : refused == "locked" ? 4 : 9;
                }
                else
                {
                    Check locked = Checks.FirstOrDefault(c => c.Number == invoice && c.LockedBy != "" && c.LockedBy != El(req, "DeviceID") && !c.Closed);
                    List<Check> found = Open(waiter, El(req, "TableNumber"), invoice).ToList();
                    if (locked != null) error = 4;
                    else if (found.Count == 0) error = 1;
                    else answer.Add(new XElement("Invoices", found.Select(c => new XElement("Invoice", new XElement("InvoiceNumber", c.Number),
                        new XElement("TableNumber", c.Table), new XElement("InvoiceAmount", Dollars(c.Balance)), new XElement("InvoiceTaxesAmount", Dollars(c.Tax))))));
                }
                answer.Add(new XElement("ErrorCode", error), new XElement("Error", error == 0 ? "" : "Refused (" + error + ")"));
                return answer.ToString(SaveOptions.DisableFormatting);
            }
        }
    }
}
