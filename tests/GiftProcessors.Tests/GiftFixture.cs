using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GiftProcessors.Tests
{
    /// <summary>
    /// Runs the gift stand-ins in this process and each processor exe as the service launches it
    /// (one '|' argument: port, host, host port, backup host, card prefix, ...), with a private Mono
    /// trust store that holds the stand-ins' localhost certificate.
    /// </summary>
    public sealed class GiftFixture : IDisposable
    {
        static readonly string Bin = ProcessorProcess.Bin;
        readonly string _trust = ProcessorProcess.TrustStore("localhost.crt", "paymentgateway.crt");
        readonly Dictionary<string, int> _ports = new Dictionary<string, int>();
        readonly List<Process> _processes = new List<Process>();
        public readonly StandIns.GivexHost Givex = new StandIns.GivexHost(0, Certificate());
        public readonly int CardServicePort = ProcessorProcess.FreePort();
        readonly System.ServiceModel.ServiceHost _cardService;
        /// <summary>The gateway at RenteDex.devprefs' address (library 038).</summary>
        readonly StandIns.MiniHttp _gateway = StandIns.GiftCardGateway.Start(47038, null, "KEY-038");
        /// <summary>The gateway at the address processor 014 names (https://paymentgateway.example, mapped to this machine in /etc/hosts).</summary>
        StandIns.MiniHttp _gateway014;
        int _id = 100000;

        public GiftFixture()
        {
            _cardService = StandIns.CardService.Start(CardServicePort);
        }

        public static X509Certificate2 Certificate()
        {
            return new X509Certificate2(Path.Combine(Bin, "localhost.pfx"), "stand-in");
        }

        /// <summary>Starts the gateway that processor 014 reaches at https://paymentgateway.example (port 443).</summary>
        public void StartGateway014()
        {
            if (!Array.Exists(Dns.GetHostAddresses("paymentgateway.example"), a => IPAddress.IsLoopback(a)))
                throw new InvalidOperationException("/etc/hosts needs the line \"127.0.0.1 paymentgateway.example\"");
            if (_gateway014 == null)
                _gateway014 = StandIns.GiftCardGateway.Start(443, new X509Certificate2(Path.Combine(Bin, "paymentgateway.pfx"), "stand-in"));
        }

        public string NextId() { return "M" + Interlocked.Increment(ref _id); }

        /// <summary>Starts <paramref name="exe"/> once with "port|<paramref name="fields"/>" and waits until it listens.</summary>
        public int Start(string exe, string fields, string key = null)
        {
            int port;
            if (_ports.TryGetValue(key ?? exe, out port))
                return port;
            port = ProcessorProcess.FreePort();
            _processes.Add(ProcessorProcess.Start(exe + ".exe", "\"" + port + "|" + fields + "\"", port,
                new Dictionary<string, string> { { "XDG_CONFIG_HOME", _trust } }));
            return _ports[key ?? exe] = port;
        }

        /// <summary>Sends a ProcessorRequestParam as the service's gift path builds it and returns the parsed RespInfo.</summary>
        public ProcessorResponseParam Send(int port, ProcessorRequestParam request)
        {
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(port, request.SerializeRequest(), 30000));
            return response;
        }

        public void Dispose()
        {
            _processes.ForEach(ProcessorProcess.Stop);
            Givex.Dispose();
            _cardService.Close();
            _gateway.Dispose();
            if (_gateway014 != null) _gateway014.Dispose();
            ProcessorProcess.Delete(_trust);
        }
    }

    [CollectionDefinition("gift")]
    public class GiftCollection : ICollectionFixture<GiftFixture>
    {
    }
}
