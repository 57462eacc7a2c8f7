using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ca.renvolia.POS;
using ca.renvolia.TablePay;
using RequestTypes = ca.renvolia.TablePay.RequestTypes;
using ResultCodes = ca.renvolia.TablePay.ResultCodes;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TablePayProcessors.Tests
{
    /// <summary>
    /// A processor exe or stand-in started with mono as the service launches it (one '|' argument),
    /// with its output lines kept; killed on Dispose.
    /// </summary>
    public sealed class Launched : IDisposable
    {
        readonly Process _process;
        readonly List<string> _lines = new List<string>();

        /// <summary>Starts <paramref name="exe"/> with <paramref name="arguments"/> as they are (a processor's '|' argument goes in quotes).</summary>
        public Launched(string exe, string arguments, int waitPort, string trustStore = null, int waitSeconds = 30)
        {
            _process = ProcessorProcess.Start(exe, arguments, waitPort, trustStore == null ? null : new Dictionary<string, string> { { "XDG_CONFIG_HOME", trustStore } },
                line => { lock (_lines) { _lines.Add(line); Monitor.PulseAll(_lines); } }, true, waitSeconds);
        }

        /// <summary>A private Mono trust store holding the stand-ins' localhost certificate (cert-sync); pass it to <see cref="Launched"/>.</summary>
        public static string TrustLocalhost()
        {
            return ProcessorProcess.TrustStore("localhost.crt");
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        public string[] Lines()
        {
            lock (_lines) return _lines.ToArray();
        }

        /// <summary>Writes a command line to the stand-in and waits for the first new output line starting with <paramref name="prefix"/>.</summary>
        public string Command(string line, string prefix, int timeoutMs = 30000)
        {
            int seen;
            lock (_lines) seen = _lines.Count;
            _process.StandardInput.WriteLine(line);
            _process.StandardInput.Flush();
            DateTime until = DateTime.Now.AddMilliseconds(timeoutMs);
            lock (_lines)
                while (true)
                {
                    string hit = _lines.Skip(seen).FirstOrDefault(l => l.StartsWith(prefix));
                    if (hit != null) return hit;
                    if (DateTime.Now > until) throw new TimeoutException("no '" + prefix + "' after " + line);
                    Monitor.Wait(_lines, 200);
                }
        }

        public void Dispose()
        {
            ProcessorProcess.Stop(_process);
        }
    }

    /// <summary>
    /// In-test peer in the place of the service's (033) TablePay host, for what the service with restaurant-pos can't give
    /// here (pay at table through the service itself: ServiceTablePayTests): the TCP peer at "tablepayhostip:tablepayhostport"
    /// that the processors' TablePayConnector sends TablePayRequest XML to. It answers as 033's TablePayProcessor.ProcessRequest
    /// does, computed from a small table/check list with states restaurant-pos doesn't keep: check queries (not found,
    /// settled, not assigned to the server, else the check), table and server queries, ADMIN_CLOSEBATCH (a request with
    /// action 51 and the TablePay transaction token sent to the processor port, as 033's BatchClose does) and postPayment
    /// (the paid amount taken off the check's balance; 025's cloud side).
    /// </summary>
    public sealed class TablePayHostPeer : IDisposable
    {
        readonly TcpListener _listener;
        public readonly int Port;
        public int ProcessorPort;
        public readonly List<TablePayRequest> Requests = new List<TablePayRequest>();
        public readonly List<POSTable> Tables = new List<POSTable>
        {
            Table("12", "7", Check("1001", "12", "7", 2500), Check("1002", "12", "7", 1800, 1800)),
            Table("14", "8", Check("1003", "14", "8", 4200)),
        };

        public TablePayHostPeer()
        {
            _listener = new TcpListener(IPAddress.Loopback, 0);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        static POSTable Table(string number, string server, params POSCheck[] checks)
        {
            return new POSTable { tableNumber = number, tableName = "Table " + number, server = server, checks = checks.ToList() };
        }

        static POSCheck Check(string number, string table, string server, int amount, int paid = 0)
        {
            var check = new POSCheck { number = number, tableNumber = table, server = server, amount = amount };
            if (paid > 0) check.payments.Add(paid);
            return check;
        }

        void Accept()
        {
            while (true)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                var data = new MemoryStream();
                var buffer = new byte[8192];
                int n;
                while (!Encoding.UTF8.GetString(data.ToArray()).TrimEnd().EndsWith("</TablePayRequest>") && (n = client.GetStream().Read(buffer, 0, buffer.Length)) > 0)
                    data.Write(buffer, 0, n);
                var request = new TablePayRequest(Encoding.UTF8.GetString(data.ToArray()));
                lock (Requests) Requests.Add(request);
                byte[] reply = Encoding.UTF8.GetBytes(Answer(request).Xml);
                client.GetStream().Write(reply, 0, reply.Length);
            }
        }

        TablePayResponse Answer(TablePayRequest request)
        {
            var response = new TablePayResponse { transactionToken = request.TransactionToken, SourceInterface = TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD };
            bool hasCheck = request.HasCheck && request.Check != "0", hasTable = request.HasTable && request.Table != "0";
            List<POSCheck> checks;
            lock (Tables)
                checks = Tables.SelectMany(t => t.checks).Where(c =>
                    (!hasCheck || c.number == request.Check) && (!hasTable || c.tableNumber == request.Table)).ToList();
            switch (request.RequestType)
            {
                case RequestTypes.ADMIN_CLOSEBATCH:
                    var close = SendToProcessor("51", 0, request, null);
                    response.responseCode = close.ResponseCode == "0" ? ResultCodes.SUCCESS : ResultCodes.ERROR_UNSPECIFIED;
                    return response;
                case RequestTypes.postPayment:
                    int paid, tip;
                    int.TryParse(request.PaymentResponse.ApprovedAmount, out paid);
                    int.TryParse(request.PaymentResponse.Tip, out tip);
                    paid -= tip; // as 033's PostPayment: the check is paid by the approved amount less the tip
                    lock (Tables)
                        foreach (POSCheck c in checks.Take(1))
                            c.payments.Add(paid);
                    response.responseCode = checks.Count == 1 ? ResultCodes.SUCCESS : ResultCodes.ERROR_CHECKNOTFOUND;
                    return response;
            }
            if (hasCheck && checks.Count == 0) response.responseCode = ResultCodes.ERROR_CHECKNOTFOUND;
            else if (hasCheck && request.HasServer && checks[0].server != request.Server) response.responseCode = ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER;
            else if (hasCheck && checks[0].balance == 0) response.responseCode = ResultCodes.ERROR_CHECKSETTLED;
            // A check open on another terminal (servicingTerminalId set and not the requester) is in use, as a POS answers it.
            else if (hasCheck && !string.IsNullOrEmpty(checks[0].servicingTerminalId) && checks[0].servicingTerminalId != request.TerminalSerialNumber) response.responseCode = ResultCodes.ERROR_TABLEINUSE;
            else
            {
                if (request.HasServer) checks = checks.Where(c => c.server == request.Server && c.balance > 0).ToList();
                response.responseCode = checks.Count > 0 ? ResultCodes.SUCCESS : ResultCodes.ERROR_NOCHECKSFORSERVER;
                foreach (var g in checks.GroupBy(c => c.tableNumber))
                    response.tables.Add(Table(g.Key, g.First().server, g.ToArray()));
            }
            return response;
        }

        /// <summary>A request to the processor port carrying the TablePay transaction token, as the service sends it.</summary>
        public ProcessorResponseParam SendToProcessor(string action, int amount, TablePayRequest tablePay, string invoice)
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "0000000" + DateTime.Now.ToString("HHmmssfff"), Action = action, Amount = amount.ToString(),
                TransTO = "20000", CompType = "127.0.0.1", IsOnline = true, InvoiceNumber = invoice, CashierNumber = tablePay.Server,
                TablePayTransactionToken = tablePay.TransactionToken, RenvoliaTransactionId = "TP" + DateTime.Now.ToString("HHmmssfff"),
            };
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(ProcessorPort, request.SerializeRequest(), 30000));
            return response;
        }

        public void Dispose()
        {
            _listener.Stop();
        }
    }
}
