using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PaxProcessor.Tests
{
    /// <summary>
    /// Starts ca.renvolia.paymentprocessors.PAXUSA.exe as the service launches it (one '|' argument: port, ..., log
    /// level, ..., key=value pairs), once per launch configuration, and sends it requests as the service does. The
    /// POSLink stand-in plays the terminal inside each process; POSLINK_DIALOG_BUTTON is the button its customer presses.
    /// </summary>
    public sealed class PaxFixture : IDisposable
    {
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        int _messageId;

        /// <summary>Where the processor keeps signature files: three folders above its own, then Temp/SigCapture.</summary>
        public static readonly string SigCapture = Path.GetFullPath(Path.Combine(ProcessorProcess.Bin, "..", "..", "..", "Temp", "SigCapture"));

        public PaxFixture()
        {
            Start("pax", "", "2");
            Start("pax-button1", "", "1");
            Start("pax-debit", "|AllowCredit=FALSE|AllowDebit=TRUE", "0");
            Start("pax-credit-tip", "|allowcredit=true|allowdebit=false|promptfortip=true", "0");
            int i = 0;
            foreach (KeyValuePair<string, int> entry in _ports)
                ProcessorProcess.WaitForPort(_processes[i++], entry.Value, entry.Key);
        }

        void Start(string key, string keyValues, string dialogButton)
        {
            int port = ProcessorProcess.FreePort();
            _processes.Add(ProcessorProcess.Start("ca.renvolia.paymentprocessors.PAXUSA.exe", "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3" + keyValues + "\"", 0,
                new Dictionary<string, string> { { "POSLINK_DIALOG_BUTTON", dialogButton } }));
            _ports[key] = port;
        }

        /// <summary>Sends a ProcessorRequestParamCrDB request to the terminal at 127.0.0.1:<paramref name="terminalPort"/> and returns the parsed RespInfo.</summary>
        public ProcessorResponseParam Send(string key, string action, string amount, Action<ProcessorRequestParamCrDB> fill = null, string terminalPort = "10009")
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000028" + Interlocked.Increment(ref _messageId),
                Action = action,
                Amount = amount,
                TransTO = "30000",
                CompType = "127.0.0.1",
                SerialPort = terminalPort,
                CashierNumber = "7",
                CardType = "",
            };
            if (fill != null)
                fill(request);
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(_ports[key], request.SerializeRequest(), 30000));
            return response;
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
            try
            {
                Directory.Delete(Path.GetDirectoryName(SigCapture), true);
            }
            catch (IOException)
            {
            }
        }
    }

    [CollectionDefinition("pax")]
    public class PaxCollection : ICollectionFixture<PaxFixture>
    {
    }
}
