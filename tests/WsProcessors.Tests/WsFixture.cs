using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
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

        static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>Starts another stand-in terminal (its own journal and last transaction) and returns its port.</summary>
        public int StartTerminal()
        {
            int port = FreePort();
            var process = Launch("wsterminal", port.ToString(), true);
            WaitForPort(process, port, "wsterminal");
            return port;
        }

        /// <summary>The stand-in's lines (messages in and out) so far.</summary>
        public string[] TerminalLog()
        {
            lock (_terminalLog) return _terminalLog.ToArray();
        }

        void Start(string key, string exe, string keyValues)
        {
            int port = FreePort();
            var process = Launch(exe, "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3|" + keyValues + "\"", false);
            WaitForPort(process, port, exe);
            _ports[key] = port;
        }

        Process Launch(string exe, string args, bool captureOutput)
        {
            var process = new Process
            {
                StartInfo = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe + ".exe"), args)
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = captureOutput,
                    WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                },
            };
            if (captureOutput)
                process.OutputDataReceived += (s, e) => { if (e.Data != null) lock (_terminalLog) _terminalLog.Add(e.Data); };
            process.Start();
            if (captureOutput)
                process.BeginOutputReadLine();
            _processes.Add(process);
            return process;
        }

        static void WaitForPort(Process process, int port, string name)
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
                    if (process.HasExited || DateTime.Now > until)
                        throw new InvalidOperationException(name + " did not start");
                }
            }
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
        }
    }

    [CollectionDefinition("ws")]
    public class WsCollection : ICollectionFixture<WsFixture>
    {
    }
}
