using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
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
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        int _messageId;

        /// <summary>Where the processor keeps signature files: three folders above its own, then Temp/SigCapture.</summary>
        public static readonly string SigCapture = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", "Temp", "SigCapture"));

        public PaxFixture()
        {
            Start("pax", "", "2");
            Start("pax-button1", "", "1");
            Start("pax-debit", "|AllowCredit=FALSE|AllowDebit=TRUE", "0");
            Start("pax-credit-tip", "|allowcredit=true|allowdebit=false|promptfortip=true", "0");
            foreach (KeyValuePair<string, int> entry in _ports)
                WaitForPort(entry.Value, entry.Key);
        }

        void Start(string key, string keyValues, string dialogButton)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var start = new ProcessStartInfo(Path.Combine(Bin, "ca.renvolia.paymentprocessors.PAXUSA.exe"), "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3" + keyValues + "\"")
            {
                UseShellExecute = false,
                WorkingDirectory = Bin,
            };
            start.EnvironmentVariables["POSLINK_DIALOG_BUTTON"] = dialogButton;
            _processes.Add(Process.Start(start));
            _ports[key] = port;
        }

        void WaitForPort(int port, string key)
        {
            for (DateTime until = DateTime.Now.AddSeconds(30); ; Thread.Sleep(100))
            {
                try
                {
                    using (var client = new TcpClient())
                        client.Connect(IPAddress.Loopback, port);
                    return;
                }
                catch (SocketException)
                {
                    if (DateTime.Now > until)
                        throw new InvalidOperationException(key + " did not start");
                }
            }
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
            foreach (Process process in _processes)
            {
                try
                {
                    process.Kill();
                    process.WaitForExit(5000);
                }
                catch (InvalidOperationException)
                {
                }
            }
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
