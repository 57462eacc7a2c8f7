using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using PayLinq.Tests;
using ZenbeVia;
using ZenbeVia.Tests;

namespace EcrProcessors.Tests
{
    /// <summary>
    /// Starts one ECR terminal stand-in (terminal input timeout 4 s) and one processor exe as the
    /// service launches it (one '|' argument, port first), and sends requests as the service does.
    /// Each processor's tests get their own pair, so the classes can run side by side. A SERIAL
    /// request names the stand-in's serial line as its COM number (PAYL_SERIAL_DEVICE).
    /// </summary>
    public abstract class EcrFixture : IDisposable
    {
        public const int InputTimeoutMs = 4000;
        public readonly int TerminalPort;
        /// <summary>The stand-in's serial line (ECR model), as COM number: PayLComm maps it to tcp://127.0.0.1:n.</summary>
        public readonly int SerialLinePort;
        readonly int _port;
        readonly List<Process> _processes = new List<Process>();
        int _messageId;

        /// <param name="model">0 ECR, 1 TETRA, 2 FENDAZO: the stand-in port offset.</param>
        /// <param name="dateForm">the form of the terminal's date (tag 102).</param>
        protected EcrFixture(string exe, int model, string keyValues, string dateForm = "yyMMdd")
        {
            int basePort = FreePort(4);
            SerialLinePort = basePort + 3;
            Start("ecrterminal", basePort + " " + InputTimeoutMs + " " + dateForm, basePort + model);
            TerminalPort = basePort + model;
            _port = FreePort(1);
            Start(exe, "\"" + _port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3" + keyValues + "\"", _port);
        }

        static readonly HashSet<int> Taken = new HashSet<int>();

        /// <summary>A loopback port with <paramref name="count"/> free ports from it on, handed out once per test run.</summary>
        static int FreePort(int count)
        {
            lock (Taken)
                while (true)
                {
                    var listener = new TcpListener(IPAddress.Loopback, 0);
                    listener.Start();
                    int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                    listener.Stop();
                    bool free = port + count < 65535;
                    for (int i = 0; i < count && free; i++)
                    {
                        try { var l = new TcpListener(IPAddress.Any, port + i); l.Start(); l.Stop(); }
                        catch (SocketException) { free = false; }
                        free = free && !Taken.Contains(port + i);
                    }
                    if (!free) continue;
                    for (int i = 0; i < count; i++) Taken.Add(port + i);
                    return port;
                }
        }

        void Start(string exe, string args, int port)
        {
            _processes.Add(ProcessorProcess.Start(exe + ".exe", args, port,
                new Dictionary<string, string> { { "PAYL_SERIAL_DEVICE", "tcp://127.0.0.1:{0}" } }, line => { }));
        }

        /// <summary>Sends a request aimed at the stand-in (after <paramref name="fill"/>) and reads the RespInfo.</summary>
        public ProcessorResponseParam Send(string action, string amount = "1250", Action<ProcessorRequestParamCrDB> fill = null)
        {
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = (Interlocked.Increment(ref _messageId) + 400).ToString(),
                Action = action,
                Amount = amount,
                TransTO = "15000",
                CompType = "127.0.0.1",
                SerialPort = TerminalPort.ToString(),
                CardType = "",
            };
            if (fill != null)
                fill(request);
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(_port, request.SerializeRequest(), 60000));
            return response;
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
        }
    }

    public class ElavonV1Fixture : EcrFixture { public ElavonV1Fixture() : base("ElavonV1", 0, "", "MMddyy") { } }
    public class GLBTABV1Fixture : EcrFixture { public GLBTABV1Fixture() : base("GLBTABV1", 0, "") { } }
    public class GlobalV2Fixture : EcrFixture { public GlobalV2Fixture() : base("GlobalV2", 0, "|AllowCredit=True|AllowDebit=True") { } }
    public class IngenicoTETRAFixture : EcrFixture { public IngenicoTETRAFixture() : base("IngenicoTETRA", 1, "|useinvoicenumberfortransactions=true") { } }
    public class FendazoV1Fixture : EcrFixture { public FendazoV1Fixture() : base("FendazoV1", 2, "") { } }
}
