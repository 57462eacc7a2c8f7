using System;
using PayLinq.Tests;
using StandIns;

namespace BeldeTra.Tests
{
    static class TrustStore
    {
        /// <summary>
        /// Before any TLS in this process: a private Mono trust store (XDG_CONFIG_HOME) holding the vendor-cloud
        /// stand-in's certificate, put there by cert-sync as on a machine that trusts it.
        /// </summary>
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Setup()
        {
            ProcessorProcess.TrustInThisProcess("vendor-cloud.crt");
        }
    }

    /// <summary>
    /// The vendor's cloud stand-in on port 443 of this machine (posting.vendor.example and services.vendor.example
    /// are mapped to 127.0.0.1 in /etc/hosts); its certificate is trusted through TrustStore.
    /// </summary>
    public sealed class VendorCloudFixture : IDisposable
    {
        public const string ClientId = "C-4100";
        public readonly VendorCloud Cloud = new VendorCloud(null, new[] { ClientId + "=FISERV" });
        readonly MiniHttp server;

        public VendorCloudFixture()
        {
            server = VendorCloud.Start(443, Cloud);
        }

        public void Dispose()
        {
            server.Dispose();
        }
    }
}
