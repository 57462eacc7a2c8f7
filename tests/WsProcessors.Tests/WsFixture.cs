using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WsProcessors.Tests
{
    /// <summary>
    /// Runs the WebSocket terminal stand-in and the processor exes as the service launches them (one '|'
    /// argument: port, ..., log level, ..., key=value pairs), and sends requests to them as the service does.
    /// </summary>
    public sealed class WsFixture : IDisposable
    {
        public readonly int TerminalPort;
        readonly List<string> _terminalLog = new List<string>();
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        int _messageId = 100000;

        public WsFixture()
        {
            TerminalPort = StartTerminal();
            Start("nua", "IngenicoNUA", "CountryCode=CAN");
            Start("nua-noreceipt", "IngenicoNUA", "DisableReceiptPrinting=true");
            Start("tsi", "TetraV2", "apiAuthKey=KEY");
        }

        /// <summary>Starts another stand-in terminal (its own journal and last transaction) and returns its port.</summary>
        public int StartTerminal()
        {
            int port = ProcessorProcess.FreePort();
            _processes.Add(ProcessorProcess.Start("wsterminal.exe", port.ToString(), port, null, line => { lock (_terminalLog) _terminalLog.Add(line); }));
            return port;
        }

        /// <summary>The stand-in's lines (messages in and out) so far.</summary>
        public string[] TerminalLog()
        {
            lock (_terminalLog) return _terminalLog.ToArray();
        }

        void Start(string key, string exe, string keyValues)
        {
            int port = ProcessorProcess.FreePort();
            _processes.Add(ProcessorProcess.Start(exe + ".exe", "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3|" + keyValues + "\"", port));
            _ports[key] = port;
        }

        /// <summary>Sends a ProcessorRequestParamCrDB request aimed at the stand-in and returns the parsed RespInfo.</summary>
        public ProcessorResponseParam Send(string key, string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000009" + Interlocked.Increment(ref _messageId),
                Action = action,
                Amount = amount,
                TransTO = "30000",
                CompType = "127.0.0.1",
                SerialPort = TerminalPort.ToString(),
                CashierNumber = "7",
                RenvoliaTransactionId = "RT" + _messageId,
            };
            if (fill != null)
                fill(request);
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(_ports[key], request.SerializeRequest(), 40000));
            return response;
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
        }
    }

    [CollectionDefinition("ws")]
    public class WsCollection : ICollectionFixture<WsFixture>
    {
    }
}
