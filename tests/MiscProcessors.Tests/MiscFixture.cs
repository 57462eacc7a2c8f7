using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MiscProcessors.Tests
{
    /// <summary>
    /// Runs the terminal stand-ins in this process and each processor exe as the service launches it
    /// (one '|' argument: port, ..., log level, terminals, flags, key=value pairs), and sends requests
    /// to them as the service does, with CompType/SerialPort pointing at the stand-in.
    /// </summary>
    public sealed class MiscFixture : IDisposable
    {
        public readonly TorvoTerminal.Terminal Torvo = new TorvoTerminal.Terminal();
        public readonly UpaTerminal.Terminal Upa = new UpaTerminal.Terminal();
        public readonly MxTerminal.Terminal Mx = new MxTerminal.Terminal();
        public readonly Dictionary<string, int> TerminalPorts = new Dictionary<string, int>();
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        int _messageId = 100000;

        public MiscFixture()
        {
            TerminalPorts["TorvoTor"] = FreePort();
            Torvo.Start(TerminalPorts["TorvoTor"]);
            TerminalPorts["GlobalUPA"] = FreePort();
            Upa.Start(TerminalPorts["GlobalUPA"]);
            TerminalPorts["PntMX915"] = FreePort();
            Mx.Start(TerminalPorts["PntMX915"]);
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        /// <summary>Starts the processor exe once and waits until it listens.</summary>
        int Start(string exe)
        {
            int port;
            if (_ports.TryGetValue(exe, out port))
                return port;
            port = FreePort();
            string args = port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3|AllowCredit=True|AllowDebit=True";
            _processes.Add(ProcessorProcess.Start(exe + ".exe", "\"" + args + "\"", port));
            return _ports[exe] = port;
        }

        /// <summary>Sends a ProcessorRequestParamCrDB aimed at the exe's stand-in and reads the RespInfo.</summary>
        public ProcessorResponseParam Send(string exe, string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            int port = Start(exe);
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000008" + Interlocked.Increment(ref _messageId),
                Action = action,
                Amount = amount,
                TransTO = "20000",
                CompType = "127.0.0.1",
                SerialPort = TerminalPorts[exe].ToString(),
                CardType = "",
                RenvoliaTransactionId = "000" + _messageId + "000000",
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
            Torvo.Stop();
            Upa.Stop();
            Mx.Stop();
        }
    }

    [CollectionDefinition("misc")]
    public class MiscCollection : ICollectionFixture<MiscFixture>
    {
    }
}
