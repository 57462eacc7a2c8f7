// 046 VelviVo: the host POS's entry points against a peer that answers as the service does.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Xunit;

namespace Plugins.Tests
{
    /// <summary>
    /// xUnit builds a new instance for each test, so the constructor and Dispose run around every
    /// test. The constructor points the current folder at the shared ini folder and records the
    /// peer's request count. Dispose puts back both the folder and the reply rule.
    /// </summary>
    public class VelviVoTests : IDisposable
    {
        // VelviVo reads Renvolia.ini once (first request) from the current folder: one peer for the whole run.
        private static readonly Lazy<(ServicePeer peer, string dir)> Shared = new Lazy<(ServicePeer, string)>(() =>
        {
            // The lambda reads the static Rule at each request rather than capturing its value, so
            // a test that assigns Rule changes what the already running peer answers.
            var peer = new ServicePeer(r => Rule(r));
            string dir = Path.Combine(Path.GetTempPath(), "velvivo-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // The ini points the plugin at the peer's chosen loopback port and leaves ClientID and
            // Location empty.
            File.WriteAllText(Path.Combine(dir, "Renvolia.ini"),
                $"<Renvolia><RenvoliaHost>127.0.0.1</RenvoliaHost><RenvoliaPort>{peer.Port}</RenvoliaPort><ClientID></ClientID><Location></Location><Debug>false</Debug></Renvolia>");
            return (peer, dir);
        });
        /// <summary>
        /// Rule is static so the peer's lambda sees changes to it. Tests that replace it rely on
        /// Dispose to restore the approving rule for the next test.
        /// </summary>
        private static Func<Dictionary<string, string>, string> Rule = r => ServicePeer.Approved(r);
        private readonly string _oldDir = Environment.CurrentDirectory;
        /// <summary>
        /// Holds the request count taken before the test. Comparing Peer.Requests.Count with it
        /// shows whether any call reached the peer.
        /// </summary>
        private readonly int _seen;

        public VelviVoTests()
        {
            Environment.CurrentDirectory = Shared.Value.dir;
            _seen = Peer.Requests.Count;
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = _oldDir;
            Rule = r => ServicePeer.Approved(r);
        }

        private static ServicePeer Peer => Shared.Value.peer;
        /// <summary>
        /// Valid only after at least one request, because it throws when the peer's list is empty.
        /// </summary>
        private Dictionary<string, string> LastRequest => Peer.Requests[Peer.Requests.Count - 1];

        /// <summary>
        /// Reads the returned pointer as an ANSI string and releases it with FreeCoTaskMem in
        /// finally, so no native buffer outlives the call.
        /// </summary>
        private static string Call(Func<string, IntPtr> entry, string xml)
        {
            IntPtr p = entry(xml);
            try { return Marshal.PtrToStringAnsi(p); } finally { Marshal.FreeCoTaskMem(p); }
        }

        [Fact]
        public void Authorize_sale_is_sent_as_a_credit_sale_and_the_approval_mapped()
        {
            string reply = Call(VelviVo.VelviVo.Authorize,
                "<CustomPayment><Amount>12.34</Amount><TAX1>0.62</TAX1><TAX2>0.50</TAX2><TransNum>501</TransNum><StationNumber>3</StationNumber></CustomPayment>");

            var req = LastRequest;
            Assert.Equal("00", req["REQUEST_TYPE"]);
            Assert.Equal("00", req["ACTION_TYPE"]);
            // The amount travels in cents and is rounded after parsing. For example, 12.34 gives
            // 1234, and the taxes 0.62 + 0.50 give 112.
            Assert.Equal(1234, Math.Round(double.Parse(req["AMOUNT"])));
            Assert.Equal(112, Math.Round(double.Parse(req["TAXAMOUNT"])));
            Assert.Equal("501", req["REQ_TRANS_ID"]);
            Assert.Equal("3", req["REGISTER"]);
            // Only the first receipt line reaches the reply: the peer's "APPROVED 00\nTHANK YOU"
            // comes back as "APPROVED 00".
            Assert.Equal("<Authorization><Approved>1</Approved><AuthCode>AUTH501</AuthCode><Tender>12.34</Tender><CardType>VI</CardType>" +
                         "<Receipt>APPROVED 00</Receipt><ProcessorInfo>PL501</ProcessorInfo></Authorization>", reply);
        }

        [Fact]
        public void Authorize_refund_by_negative_amount_and_the_licence_refusal_is_not_approved()
        {
            Rule = ServicePeer.NotLicensed;   // a fresh installation refuses credit requests
            string reply = Call(VelviVo.VelviVo.Authorize, "<CustomPayment><Amount>-5.00</Amount><TransNum>502</TransNum></CustomPayment>");

            // A negative amount goes out without its sign, so -5.00 is sent as AMOUNT 500, and
            // ACTION_TYPE differs from the sale's 00.
            Assert.Equal("10", LastRequest["ACTION_TYPE"]);
            Assert.Equal("500", LastRequest["AMOUNT"]);
            Assert.Equal("<Authorization><Approved>0</Approved><DisplayMsg>Request not supported</DisplayMsg></Authorization>", reply);
        }

        [Fact]
        public void Authorize_zero_or_missing_amount_is_refused_without_a_request()
        {
            Assert.Contains("<Approved>0</Approved>", Call(VelviVo.VelviVo.Authorize, "<CustomPayment><Amount>0</Amount></CustomPayment>"));
            // Both calls are refused without reaching the peer, which the unchanged request count
            // confirms.
            Assert.Contains("<Approved>0</Approved>", Call(VelviVo.VelviVo.Authorize, "<CustomPayment><TransNum>1</TransNum></CustomPayment>"));
            Assert.Equal(_seen, Peer.Requests.Count);
        }

        [Fact]
        public void Authorize_processed_amount_above_the_request_comes_back_as_tip()
        {
            // The Replace only matches if the plugin sends 10.00 as AMOUNT 1000. The peer then
            // reports 1150, and the extra 150 cents come back as a 1.5 tip on a tender of 10.
            Rule = r => ServicePeer.Approved(r).Replace("<ProcessedAmount>1000</ProcessedAmount>", "<ProcessedAmount>1150</ProcessedAmount>");
            string reply = Call(VelviVo.VelviVo.Authorize, "<CustomPayment><Amount>10.00</Amount><TransNum>503</TransNum></CustomPayment>");

            Assert.Contains("<Tip>1.5</Tip><Tender>10</Tender>", reply);
        }

        [Fact]
        public void Admin_test_and_settlement_answer_locally_void_goes_to_service_refund_is_not_supported()
        {
            // Request types 1 and 8, and the refusal of type 5, are answered without reaching the
            // peer. Only type 4 below sends a request, and it carries the original's transaction
            // number and auth code.
            Assert.Equal("<Authorization><Approved>1</Approved></Authorization>", Call(VelviVo.VelviVo.Admin, "<A><RequestType>1</RequestType></A>"));
            Assert.Equal("<Authorization><Approved>1</Approved></Authorization>", Call(VelviVo.VelviVo.Admin, "<A><RequestType>8</RequestType></A>"));
            Assert.Equal("<Authorization><Approved>0</Approved><DisplayMsg>Request type not supported</DisplayMsg></Authorization>",
                         Call(VelviVo.VelviVo.Admin, "<A><RequestType>5</RequestType></A>"));
            Assert.Equal(_seen, Peer.Requests.Count);

            string reply = Call(VelviVo.VelviVo.Admin, "<A><RequestType>4</RequestType><TransNum>501</TransNum><AuthCode>AUTH501</AuthCode></A>");
            Assert.Equal("30", LastRequest["ACTION_TYPE"]);
            Assert.Equal("501", LastRequest["REQ_TRANS_ID"]);
            Assert.Equal("AUTH501", LastRequest["Orig_Auth_Code"]);
            Assert.StartsWith("<Authorization><Approved>1</Approved><DisplayMsg>Approved</DisplayMsg><Receipt>APPROVED 00", reply);
        }

        [Fact]
        public void Gift_is_never_approved()
        {
            // Gift gets a fixed refusal and never contacts the peer.
            Assert.Equal("<Authorization><Approved>0</Approved><DisplayMsg>Not Approved</DisplayMsg></Authorization>",
                         Call(VelviVo.VelviVo.Gift, "<CustomPayment><Amount>5.00</Amount><TransNum>504</TransNum></CustomPayment>"));
            Assert.Equal(_seen, Peer.Requests.Count);
        }
    }
}
