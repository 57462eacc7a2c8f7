using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CgiProcessors.Tests
{
    /// <summary>
    /// Runs the cgi.html terminal stand-in in this process and each processor exe as the service
    /// launches it (one '|' argument: port, ..., log level, terminals, flags, key=value pairs), and
    /// sends requests to them as the service does.
    /// </summary>
    public sealed class CgiFixture : IDisposable
    {
        public readonly CgiTerminal.Terminal Terminal = new CgiTerminal.Terminal();
        public readonly int TerminalPort = FreePort();
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        int _messageId = 100000;

        public CgiFixture()
        {
            Terminal.Start(TerminalPort);
            Start("005", "Calmevik");
            Start("006", "SolmeTra");
            Start("017", "GlobalCalmevikPATTZSeries");
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        /// <summary>Starts the processor once under <paramref name="key"/> and waits until it listens.</summary>
        public void Start(string key, string exe, int flags = 3, string country = "USA")
        {
            if (_ports.ContainsKey(key))
                return;
            int port = FreePort();
            string args = port + "|||||FALSE|TRUE|||0|127.0.0.1:" + TerminalPort + ":KEY-" + key + ":REG-" + key + ";|FALSE|FALSE|"
                + flags + "|CountryCode=" + country + "|processorPort=" + port;
            StartWith(key, exe, port, args);
        }

        /// <summary>Starts the processor once under <paramref name="key"/> with the launch argument given.</summary>
        public void StartWith(string key, string exe, int port, string args)
        {
            if (_ports.ContainsKey(key))
                return;
            _processes.Add(ProcessorProcess.Start(exe + ".exe", "\"" + args + "\"", port));
            _ports[key] = port;
        }

        /// <summary>Sends a ProcessorRequestParamCrDB request aimed at the stand-in and returns the RespInfo.</summary>
        public string Send(string key, Action<ProcessorRequestParamCrDB> fill = null)
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000008" + Interlocked.Increment(ref _messageId),
                Action = "00",
                Amount = "1250",
                TransTO = "20000",
                CompType = "127.0.0.1",
                SerialPort = TerminalPort.ToString(),
                CardType = "",
            };
            request.CustomValue.TerminalAuthKey = "KEY";
            request.CustomValue.GprsID = "REG";
            request.CustomValue.RegisterID = "REG";
            if (fill != null)
                fill(request);
            return ProcessorTestClient.Send(_ports[key], request.SerializeRequest(), 30000);
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
            Terminal.Stop();
        }
    }

    [CollectionDefinition("cgi")]
    public class CgiCollection : ICollectionFixture<CgiFixture>
    {
    }
}
