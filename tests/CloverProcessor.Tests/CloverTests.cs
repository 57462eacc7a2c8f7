/*
 * Starts the processor with an unpaired device and a local service peer, pairs it in the fixture's
 * constructor, then checks the replies to payment, adjust, refund, void, closeout and status
 * requests. The constructor's steps must keep their order: the first pairing request returns a
 * code, the fixture waits until the peer has received both the code update and the token update,
 * and only then sends the second pairing request, which must find the device ready. Requests are
 * ReqInfo XML built by Req, and the tests read reply elements through ProcessorHost.Tag. The
 * fixture is shared by the whole class, so the device's payments and batch carry over between
 * tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;
using static CloverProcessor.Tests.ProcessorHost;

namespace CloverProcessor.Tests
{
    /// <summary>
    /// Processor 001 on a device of the SDK stand-in, tips prompted (PromptForTip=True): pairs the device with the first
    /// request, as a fresh installation does, then serves the tests.
    /// </summary>
    public sealed class CloverFixture : IDisposable
    {
        /// <summary>
        /// Used both as CompType in every request and as the TerminalIpAddress the token update
        /// must name.
        /// </summary>
        public const string Terminal = "127.0.0.1";
        public readonly ServicePeer Service = new ServicePeer();
        public readonly ProcessorHost Processor;
        public readonly string FirstReply, PairingCodeUpdate, TokenUpdate, SecondReply;

        public CloverFixture()
        {
            Processor = new ProcessorHost(port => port + "||||||FALSE|||1||TRUE|FALSE|3|pairingKeys=|PromptForTip=True|unioenabled=False|CardEntry=0" +
                "|tablepayhostip=127.0.0.1|tablepayhostport=" + Service.Port,
                new Dictionary<string, string> { { "CLOVER_STANDIN_PAIRING_MS", "300" } });
            // Unpaired, the processor answers this first Action 24 with the pairing code in
            // ResponseCode.
            FirstReply = Processor.Send(Req("24", 0));
            // WaitFor polls the peer's messages for up to 10 s and returns null if none matches.
            PairingCodeUpdate = Service.WaitFor(m => m.Contains("<Action>2</Action>") && m.Contains("<TerminalPairingCode>"));
            TokenUpdate = Service.WaitFor(m => m.Contains("<Action>1</Action>"));
            // Sent only after the token update has arrived, so the device should already be
            // paired.
            SecondReply = Processor.Send(Req("24", 0));
        }

        /// <summary>
        /// MessageIdentifier is always M1 and SerialPort always 12345; the transaction id is "RT"
        /// plus eight hex characters of a new Guid, so no two requests share one, and extra lands
        /// just before the closing tag.
        /// </summary>
        public static string Req(string action, long amount, string extra = "", string country = "CAN")
        {
            return "<ReqInfo><MessageIdentifier>M1</MessageIdentifier><Amount>" + amount + "</Amount><Action>" + action +
                "</Action><TransTO>20000</TransTO><CompType>" + Terminal + "</CompType><SerialPort>12345</SerialPort>" +
                "<RenvoliaTransactionId>RT" + Guid.NewGuid().ToString("N").Substring(0, 8) + "</RenvoliaTransactionId><Country>" + country + "</Country>" + extra + "</ReqInfo>";
        }

        /// <summary>
        /// Stops the processor before the peer it reports to.
        /// </summary>
        public void Dispose() { Processor.Dispose(); Service.Dispose(); }
    }

    /// <summary>
    /// IClassFixture builds one CloverFixture for the class, so pairing happens once for all tests.
    /// </summary>
    public class CloverTests : IClassFixture<CloverFixture>
    {
        readonly CloverFixture _f;
        public CloverTests(CloverFixture f) { _f = f; }

        string Send(string action, long amount, string extra = "", string country = "CAN") { return _f.Processor.Send(CloverFixture.Req(action, amount, extra, country)); }

        [Fact]
        public void Pairing_ReturnsTheCodeThenSendsTheTokenToTheService()
        {
            string code = Tag(_f.FirstReply, "ResponseCode");
            // The code must be six digits and appear both in the verbiage and in the pairing-code
            // update; the token update carries a 32-character lowercase hex token in the same
            // element.
            Assert.Matches("^[0-9]{6}$", code);
            Assert.Contains(code, Tag(_f.FirstReply, "Verbiage"));
            Assert.Contains("<TerminalPairingCode>" + code + "</TerminalPairingCode>", _f.PairingCodeUpdate);
            Assert.Contains("<TerminalIpAddress>" + CloverFixture.Terminal + "</TerminalIpAddress>", _f.TokenUpdate);
            Assert.Matches("<TerminalPairingCode>[0-9a-f]{32}</TerminalPairingCode>", _f.TokenUpdate);
            // A further Action 2 update with no pairing code must also reach the peer.
            Assert.NotNull(_f.Service.WaitFor(m => m.Contains("<Action>2</Action>") && !m.Contains("<TerminalPairingCode>")));
            Assert.Equal("0", Tag(_f.SecondReply, "ResponseCode"));
            Assert.Equal("Terminal is already paired and ready for use", Tag(_f.SecondReply, "Verbiage"));
        }

        [Fact]
        public void Sale_InCanadaRunsWithTheCustomersTipIncluded()
        {
            string r = Send("00", 1250);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            // Tips are prompted, so a 1250 sale in Canada comes back as 1250 + 187 = 1437.
            Assert.Equal("1437", Tag(r, "ProcessAmt"));
            Assert.Equal("187", Tag(r, "TipAmt"));
            Assert.Equal("VISA", Tag(r, "CardCode"));
            Assert.Equal("C", Tag(r, "CardEntryMode"));
            Assert.Matches("^[A-Z0-9]{6}$", Tag(r, "ProviderTransID"));
            Assert.Equal("CLOSED", Tag(r, "TransStatus"));
        }

        [Fact]
        public void Sale_OnAnotherTerminalWithItsAuthKeyRunsWithoutPairing()
        {
            // The stand-in device accepts the token it issues for its endpoint (Device.TokenFor).
            string endpoint = "wss://127.0.0.2:12345/remote_pay", token;
            using (var sha = System.Security.Cryptography.SHA256.Create())
                token = string.Concat(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes("clover-stand-in-token:" + endpoint)).Select(b => b.ToString("x2"))).Substring(0, 32);
            string r = _f.Processor.Send(CloverFixture.Req("00", 1250, "<CustomParam><TerminalAuthKey>" + token + "</TerminalAuthKey></CustomParam>")
                .Replace("<CompType>127.0.0.1</CompType>", "<CompType>127.0.0.2</CompType>"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("1437", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Sale_DeclinedAndCancelledOnTheDevice()
        {
            string declined = Send("00", 2051);
            Assert.Equal("303", Tag(declined, "ResponseCode"));
            Assert.Equal("DECLINED", Tag(declined, "Verbiage"));
            string cancelled = Send("00", 2052);
            Assert.Equal("300", Tag(cancelled, "ResponseCode"));
            Assert.Equal("Transaction cancelled by the customer", Tag(cancelled, "Verbiage"));
        }

        [Fact]
        public void Auth_OutsideCanadaThenTipAdjust()
        {
            string auth = Send("00", 3000, "", "USA");
            Assert.Equal("0", Tag(auth, "ResponseCode"));
            // Outside Canada the payment stays PENDING with no tip, and adjusting it by 450 gives
            // 3000 + 450 = 3450.
            Assert.Equal("PENDING", Tag(auth, "TransStatus"));
            Assert.Equal("0", Tag(auth, "TipAmt"));
            string adjust = Send("05", 0, "<TipAmount>450</TipAmount><OrigInvNum>" + Tag(auth, "InvoiceNo") +
                "</OrigInvNum><VoidOrigTrxRefNumber>" + Tag(auth, "TransactionReferenceNumber") + "</VoidOrigTrxRefNumber>");
            Assert.Equal("0", Tag(adjust, "ResponseCode"));
            Assert.Equal("3450", Tag(adjust, "ProcessAmt"));
            // An unknown reference number must fail with 303 rather than adjust some other
            // payment.
            string again = Send("05", 0, "<TipAmount>450</TipAmount><VoidOrigTrxRefNumber>NOSUCHPAYMENT</VoidOrigTrxRefNumber>");
            Assert.Equal("303", Tag(again, "ResponseCode"));
            Assert.Equal("Payment not found", Tag(again, "Verbiage"));
        }

        [Fact]
        public void ManualRefund_IsApproved()
        {
            string r = Send("10", 4100);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("M/C", Tag(r, "CardCode"));
            Assert.Equal("4100", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Void_OnceOnly_WithTheOriginalAuthCode()
        {
            // The void reuses the sale's InvoiceNo, reference number and auth code; sending the
            // same void a second time must fail with 303.
            string sale = Send("00", 1000);
            string extra = "<VoidOrigInvoiceNo>" + Tag(sale, "InvoiceNo") + "</VoidOrigInvoiceNo><VoidOrigTrxRefNumber>" +
                Tag(sale, "TransactionReferenceNumber") + "</VoidOrigTrxRefNumber><VoidOrigAthCode>" + Tag(sale, "ProviderTransID") + "</VoidOrigAthCode>";
            string voided = Send("30", 0, extra);
            Assert.Equal("0", Tag(voided, "ResponseCode"));
            Assert.Equal(Tag(sale, "ProviderTransID"), Tag(voided, "ProviderTransID"));
            string twice = Send("30", 0, extra);
            Assert.Equal("303", Tag(twice, "ResponseCode"));
            Assert.Equal("Payment already voided", Tag(twice, "Verbiage"));
        }

        [Fact]
        public void Closeout_ClosesTheBatch()
        {
            // A 500 sale first makes sure the batch holds a payment before it is closed.
            Send("00", 500);
            string r = Send("51", 0);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Contains("BATCH ", Tag(r, "MerchantReceipt"));
            // Asked right after the close, Action 53 finds no payments in the batch.
            string empty = Send("53", 0);
            Assert.Contains("PAYMENTS 0", Tag(empty, "MerchantReceipt"));
        }

        [Fact]
        public void Status_UnsupportedActionAndDecimalAmount()
        {
            string status = Send("29", 0);
            // Tag returns null when an element is absent, so string.Empty here means ResponseCode
            // is present but empty.
            Assert.Equal(string.Empty, Tag(status, "ResponseCode"));
            string unsupported = Send("99", 0);
            Assert.Equal("2", Tag(unsupported, "ResponseCode"));
            Assert.Equal("Unsupported functionality: 99", Tag(unsupported, "Verbiage"));
            // Only the amount's form changes, so the -1 is due to the decimal 12.50 alone.
            string decimalAmount = _f.Processor.Send(CloverFixture.Req("00", 1250).Replace("<Amount>1250</Amount>", "<Amount>12.50</Amount>"));
            Assert.Equal("-1", Tag(decimalAmount, "ResponseCode"));
        }
    }
}
