using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OmniBridge.Tests
{
    /// <summary>
    /// Starts the stand-ins (Android terminal, PATHWAY relay on socket-service.example:443) and processor 027 twice as
    /// the service launches it (one '|' argument): LOCAL and CLOUD, both with the TablePay relay aimed at a small
    /// in-test service that answers TablePay requests. The CLOUD copy trusts the relay's certificate through a
    /// private Mono store (cert-sync --user under its own XDG_CONFIG_HOME).
    /// </summary>
    public sealed class OmniFixture : IDisposable
    {
        public const string Exe = "ca.renvolia.paymentprocessors.OMNIBridge.exe";
        readonly List<Process> _processes = new List<Process>();
        readonly List<string> _relayLog = new List<string>();
        readonly string _config = ProcessorProcess.TrustStore("socket-service.example.crt");
        readonly TcpListener _service = new TcpListener(IPAddress.Loopback, 0);
        int _messageId = 500000;
        Process _relay;

        public readonly int TerminalPort = FreePort(), LocalPort = FreePort(), CloudPort = FreePort(), PassthroughPort = FreePort();
        public string LastServiceRequest;

        public OmniFixture()
        {
            try
            {
                Start();
            }
            catch
            {
                Dispose();
                throw;
            }
        }

        void Start()
        {
            _service.Start();
            new Thread(ServeTablePay) { IsBackground = true }.Start();
            int servicePort = ((IPEndPoint)_service.LocalEndpoint).Port;

            Launch("android-terminal.exe", TerminalPort.ToString(), TerminalPort, null);
            StartRelay();

            string common = "|||||FALSE|TRUE|||0||FALSE|FALSE|3|clientId=C1|enabletablepay=True|tablepayhostip=127.0.0.1|tablepayhostport=" + servicePort;
            Launch(Exe, "\"" + LocalPort + common + "|tablepayhostlocale=0|tablepayport=" + PassthroughPort + "\"", LocalPort, null);
            Launch(Exe, "\"" + CloudPort + common + "|tablepayhostlocale=1|tablepayport=" + FreePort() + "|location=L1|register=R1\"", CloudPort, null, _config);
            for (DateTime until = DateTime.Now.AddSeconds(20); !RelayLog().Any(l => l.Contains("connected host C1/L1/R1")); Thread.Sleep(100))
                if (DateTime.Now > until) throw new InvalidOperationException("the CLOUD processor did not connect to PATHWAY");
        }

        void StartRelay()
        {
            int seen = RelayLog().Length;
            _relay = Launch("pathway-service.exe", "443 PW1,PW2", 0, _relayLog);
            for (DateTime until = DateTime.Now.AddSeconds(30); !RelayLog().Skip(seen).Any(l => l.StartsWith("pathway-service listening")); Thread.Sleep(100))
                if (_relay.HasExited || DateTime.Now > until) throw new InvalidOperationException("pathway-service could not listen on 127.0.0.1:443");
        }

        /// <summary>Stops the PATHWAY relay (the CLOUD processor's link closes) and starts it again; the processor is not told.</summary>
        public void RestartRelay()
        {
            _processes.Remove(_relay);
            ProcessorProcess.Stop(_relay);
            Thread.Sleep(1000);
            StartRelay();
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        public string[] RelayLog()
        {
            lock (_relayLog) return _relayLog.ToArray();
        }

        /// <summary>Starts <paramref name="exe"/> and waits for <paramref name="port"/> (none for 0); output lines go to <paramref name="output"/>.</summary>
        Process Launch(string exe, string args, int port, List<string> output, string xdgConfig = null)
        {
            var process = ProcessorProcess.Start(exe, args, port, xdgConfig == null ? null : new Dictionary<string, string> { { "XDG_CONFIG_HOME", xdgConfig } },
                line => { if (output != null) lock (output) output.Add(line); });
            _processes.Add(process);
            return process;
        }

        /// <summary>The service's side of a TablePay exchange: one XML request per connection, answered with a
        /// TablePayResponse naming the table and request type it was asked about (ResponseCode 3 without a table),
        /// sent in two parts.</summary>
        void ServeTablePay()
        {
            while (true)
            {
                using (var client = _service.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var text = new StringBuilder();
                    var buffer = new byte[4096];
                    int n;
                    while (!text.ToString().EndsWith("</TablePayRequest>") && (n = stream.Read(buffer, 0, buffer.Length)) > 0)
                        text.Append(Encoding.UTF8.GetString(buffer, 0, n));
                    LastServiceRequest = text.ToString();
                    var doc = new XmlDocument();
                    doc.LoadXml(LastServiceRequest);
                    string table = doc.DocumentElement["Table"]?.InnerText, type = doc.DocumentElement["RequestType"]?.InnerText;
                    string reply = "<TablePayResponse><SourceInterface>1</SourceInterface><ResponseCode>" + (table == null ? 3 : 0) +
                        "</ResponseCode><ResponseText>table " + table + " request " + type + "</ResponseText></TablePayResponse>";
                    byte[] bytes = Encoding.UTF8.GetBytes(reply);
                    // The reply comes in two writes, the first without any '>', as a TCP stream may deliver it.
                    stream.Write(bytes, 0, 5);
                    stream.Flush();
                    Thread.Sleep(200);
                    stream.Write(bytes, 5, bytes.Length - 5);
                }
            }
        }

        /// <summary>Sends a ProcessorRequestParamCrDB to a processor as the service does and returns the parsed RespInfo.</summary>
        public ProcessorResponseParam Send(int port, string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "INV" + Interlocked.Increment(ref _messageId),
                Action = action,
                Amount = amount,
                TransTO = "20000",
                CompType = "127.0.0.1",
                SerialPort = TerminalPort.ToString(),
                PathwayId = "PW1",
                CashierNumber = "7",
            };
            if (fill != null)
                fill(request);
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(port, request.SerializeRequest(), 30000));
            return response;
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
            _service.Stop();
            ProcessorProcess.Delete(_config);
        }
    }

    [CollectionDefinition("omni")]
    public class OmniCollection : ICollectionFixture<OmniFixture>
    {
    }
}
