/*
 * Runs a REST processor executable against the API started by PayJunctionApi.Start over HTTPS on a
 * free local port. PayJunctionFixture starts that API with the certificate from
 * StandInCertificate, plus one ProcessorHost whose launch line carries the key, the API address
 * and host credentials; xUnit shares both across PayJunctionTests. Each test sends a Req and reads
 * fields with Tag. The void reuses the reference number from a sale's reply, and one test starts a
 * second processor under another locale against the same API.
 */
using System;
using StandIns;
using Xunit;
using static RestProcessors.Tests.ProcessorHost;

namespace RestProcessors.Tests
{
    /// <summary>Processor 029 (PayJunction) against the smart-terminal REST API stand-in.</summary>
    public sealed class PayJunctionFixture : IDisposable
    {
        public readonly int ApiPort = FreePort();
        readonly IDisposable _api;
        public readonly ProcessorHost Processor;

        public PayJunctionFixture()
        {
            _api = PayJunctionApi.Start(ApiPort, StandInCertificate());
            // The lambda puts the processor's own port in front. The API address travels as
            // GCServer=localhost:port among the named settings at the end of the line.
            Processor = new ProcessorHost("ca.renvolia.paymentprocessors.PayJunction.exe",
                port => port + "|||||FALSE|FALSE|||1||FALSE|FALSE|3|apiAuthKey=PJKEY|GCServer=localhost:" + ApiPort + "|HostUserID=pjuser|HostUserPassword=pjpass", true);
        }

        public void Dispose() { Processor.Dispose(); _api.Dispose(); }
    }

    public class PayJunctionTests : IClassFixture<PayJunctionFixture>
    {
        readonly PayJunctionFixture _f;
        public PayJunctionTests(PayJunctionFixture f) { _f = f; }

        /// <summary>
        /// terminalId defaults to 7 and becomes MerchantTerminalId inside CustomParam. Tests pass 0
        /// or an empty string to draw two different refusals.
        /// </summary>
        static string Req(string action, int amount, string terminalId = "7", string extra = "")
        {
            return "<ReqInfo><MessageIdentifier>1</MessageIdentifier><Amount>" + amount + "</Amount><Action>" + action +
                "</Action><TransTO>20000</TransTO><CompType>localhost</CompType><CustomParam><MerchantTerminalId>" + terminalId +
                "</MerchantTerminalId></CustomParam><UUIDTerminal>6a3c2f4e-1b2d-4c5e-8f90-a1b2c3d4e5f6</UUIDTerminal>" +
                "<RenvoliaTransactionId>RT0001</RenvoliaTransactionId>" + extra + "</ReqInfo>";
        }

        [Fact]
        public void Sale_PollsUntilCompleteAndReadsTheTransaction()
        {
            string r = _f.Processor.Send(Req("00", 1234));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("1234", Tag(r, "ProcessAmt"));
            Assert.Matches("^[0-9]{6}$", Tag(r, "ProviderTransID"));
            Assert.Equal("VISA", Tag(r, "CardCode"));
            Assert.Equal("************1111", Tag(r, "CardNo"));
            Assert.Matches("^[0-9]+$", Tag(r, "TransactionReferenceNumber"));
        }

        [Fact]
        public void Sale_OnAFrenchCanadianSystem_SendsTheAmountWithADot()
        {
            // The extra argument fr_CA.UTF-8 runs this processor under a French Canadian locale,
            // where the decimal separator is a comma. Approval at 1234 shows the amount still
            // reached the API in a form it accepts.
            using (var processor = new ProcessorHost("ca.renvolia.paymentprocessors.PayJunction.exe",
                port => port + "|||||FALSE|FALSE|||1||FALSE|FALSE|3|apiAuthKey=PJKEY|GCServer=localhost:" + _f.ApiPort + "|HostUserID=pjuser|HostUserPassword=pjpass", true, "fr_CA.UTF-8"))
            {
                string r = processor.Send(Req("00", 1234));
                Assert.Equal("0", Tag(r, "ResponseCode"));
                Assert.Equal("1234", Tag(r, "ProcessAmt"));
            }
        }

        [Fact]
        public void Refund_IsApproved()
        {
            string r = _f.Processor.Send(Req("10", 500));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("500", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Void_PutsTheOriginalTransaction()
        {
            string sale = _f.Processor.Send(Req("00", 2500));
            string id = Tag(sale, "TransactionReferenceNumber");
            // The void quotes the sale's TransactionReferenceNumber and expects that same
            // reference and the sale's 2500 back.
            string r = _f.Processor.Send(Req("30", 0, extra: "<VoidOrigTrxRefNumber>" + id + "</VoidOrigTrxRefNumber>"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal(id, Tag(r, "TransactionReferenceNumber"));
            Assert.Equal("2500", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Decline_PassesTheResponseCodeThrough()
        {
            // Amount 1251 draws a decline whose code 51 and text are passed through unchanged.
            string r = _f.Processor.Send(Req("00", 1251));
            Assert.Equal("51", Tag(r, "ResponseCode"));
            Assert.Equal("Insufficient Funds", Tag(r, "Verbiage"));
        }

        [Fact]
        public void ErrorsReplies_GiveTheirMessages()
        {
            // Terminal ID 0 and the unknown transaction id 999999 both end in ResponseCode 300,
            // each with its own error text in Verbiage.
            string sale = _f.Processor.Send(Req("00", 1000, terminalId: "0"));
            Assert.Equal("300", Tag(sale, "ResponseCode"));
            Assert.Equal("Terminal ID is required (terminalId)", Tag(sale, "Verbiage"));
            string voided = _f.Processor.Send(Req("30", 0, extra: "<VoidOrigTrxRefNumber>999999</VoidOrigTrxRefNumber>"));
            Assert.Equal("300", Tag(voided, "ResponseCode"));
            Assert.Equal("Transaction not found (transactionId)", Tag(voided, "Verbiage"));
        }

        [Fact]
        public void Refusals_MissingMerchantTerminalIdAndUnknownAction()
        {
            // An empty terminal ID gives 200 with a missing-parameter message, while action 41
            // gives -1.
            string r = _f.Processor.Send(Req("00", 1000, terminalId: ""));
            Assert.Equal("200", Tag(r, "ResponseCode"));
            Assert.Equal("Missing required parameters: Merchant Terminal ID", Tag(r, "Verbiage"));
            r = _f.Processor.Send(Req("41", 1000));
            Assert.Equal("-1", Tag(r, "ResponseCode"));
        }
    }
}
