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

namespace SerialProcessors.Tests
{
    /// <summary>
    /// Makes a pty pair with socat (com1 and term), runs the SoftPay terminal stand-in on term in this
    /// process, serves com1 over TCP as ser2net would (Mono's SerialPort cannot open a pty), and
    /// starts each processor exe as the service launches it, with PAYL_SERIAL_DEVICE pointing COM n
    /// at that line; sends requests as the service does.
    /// </summary>
    public sealed class SerialFixture : IDisposable
    {
        public readonly SoftPayTerminal.Terminal Terminal = new SoftPayTerminal.Terminal();
        readonly string _dir = Path.Combine(Path.GetTempPath(), "softpay-" + Guid.NewGuid().ToString("N"));
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        string _device;

        public SerialFixture()
        {
            Directory.CreateDirectory(_dir);
            _processes.Add(Process.Start(new ProcessStartInfo("socat",
                "pty,raw,echo=0,link=" + _dir + "/com1 pty,raw,echo=0,link=" + _dir + "/term") { UseShellExecute = false }));
            for (DateTime until = DateTime.Now.AddSeconds(10); !File.Exists(_dir + "/term") || !File.Exists(_dir + "/com1"); Thread.Sleep(50))
                if (DateTime.Now > until)
                    throw new InvalidOperationException("socat made no pty pair");
            Terminal.Start(_dir + "/term");
            // One connection at a time, closed at once when the processor closes its end.
            int line = FreePort(1);
            _processes.Add(Process.Start(new ProcessStartInfo("socat", "-t 0 tcp-listen:" + line
                + ",bind=127.0.0.1,reuseaddr,fork,max-children=1 file:" + _dir + "/com1,raw,echo=0") { UseShellExecute = false }));
            _device = "tcp://127.0.0.1:" + line / 10 + "{0}";
            Start("009", "MirenoCrDb");
            Start("019", "GlobalV1");
        }

        /// <summary>A free port, ending in <paramref name="lastDigit"/> when one is given (so COM1 maps to it).</summary>
        static int FreePort(int lastDigit = -1)
        {
            for (;;)
            {
                int port = ProcessorProcess.FreePort();
                if (lastDigit < 0 || port % 10 == lastDigit)
                    return port;
            }
        }

        void Start(string key, string exe)
        {
            int port = FreePort();
            _processes.Add(ProcessorProcess.Start(exe + ".exe", "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3\"", port,
                new Dictionary<string, string> { { "PAYL_SERIAL_DEVICE", _device } }));
            _ports[key] = port;
        }

        /// <summary>Sends a ProcessorRequestParamCrDB for COM1 (a 1250-cent sale unless changed) and returns the RespInfo.</summary>
        public string Send(string key, Action<ProcessorRequestParamCrDB> fill = null)
        {
            var request = new ProcessorRequestParamCrDB { Action = "00", Amount = "1250", TransTO = "5000", CompType = "SERIAL", SerialPort = "1" };
            if (fill != null)
                fill(request);
            return ProcessorTestClient.Send(_ports[key], request.SerializeRequest(), 30000);
        }

        public void Dispose()
        {
            _processes.Reverse();
            _processes.ForEach(ProcessorProcess.Stop);
            Terminal.Stop();
            try { Directory.Delete(_dir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("serial")]
    public class SerialCollection : ICollectionFixture<SerialFixture>
    {
    }
}
