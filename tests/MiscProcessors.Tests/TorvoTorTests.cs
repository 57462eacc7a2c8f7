/*
 * Drives processor TorvoTor through the shared MiscFixture and checks the parsed replies. It
 * covers sales, refunds, voids, ping, the terminal log, batch reports, partial approval, declines
 * and timeouts. Each test calls _f.Send with the processor name, an action code and an amount in
 * cents. An optional lambda fills extra request fields. Tests in the "misc" collection share one
 * fixture, so terminal state such as the open batch and voided invoices carries over between calls
 * and between tests.
 */
using Xunit;

namespace MiscProcessors.Tests
{
    /// <summary>013 TorvoTor against the key^value terminal stand-in.</summary>
    [Collection("misc")]
    public class TorvoTorTests
    {
        readonly MiscFixture _f;

        public TorvoTorTests(MiscFixture f)
        {
            _f = f;
        }

        [Fact]
        public void Sale_WithTip_ApprovesBasePlusTip()
        {
            // The tip is added to the base, so 1250 + 200 gives the approved 1450. The card number
            // comes back masked to its last four digits.
            var r = _f.Send("TorvoTor", "00", "1250", q => { q.TipAmount = "200"; q.InvoiceNumber = "T-SALE"; });
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1450", r.ApprovedAmount);
            Assert.Equal("200", r.Tip);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("************1111", r.CardNumber);
            Assert.Equal(6, r.AuthCode.Length);
            Assert.Contains("CUSTOMER COPY", r.TerminalReceipt);
        }

        [Fact]
        public void Refund_IsApproved_WithTheDebitCardReadFromTheReceipt()
        {
            var r = _f.Send("TorvoTor", "10", "802", q => q.InvoiceNumber = "T-REF");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("802", r.ApprovedAmount);
            Assert.Equal("DEBIT", r.CardType);
        }

        [Fact]
        public void Void_ByInvoice_IsApprovedOnce_ThenUnableToLocate()
        {
            var sale = _f.Send("TorvoTor", "00", "3000", q => q.InvoiceNumber = "T-VOID");
            // The void names the sale by invoice and auth code, and the reply carries that same
            // auth code back.
            var voided = _f.Send("TorvoTor", "30", "3000", q => { q.VoidOrigInvoiceNo = "T-VOID"; q.VoidOrigAthCode = sale.AuthCode; });
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("3000", voided.ApprovedAmount);
            Assert.Equal(sale.AuthCode, voided.AuthCode);

            // The repeat sends only the invoice. Since that sale is already voided, it is answered
            // with 25 instead of 0.
            var again = _f.Send("TorvoTor", "30", "3000", q => q.VoidOrigInvoiceNo = "T-VOID");
            Assert.Equal("25", again.ResponseCode);
            Assert.Equal("Unable to locate", again.Verbiage);
        }

        [Fact]
        public void Ping_ReportsTheTerminalIds()
        {
            var r = _f.Send("TorvoTor", "29", "0");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("(TID: TV047013; MID: 000000471300; SER: SN-47013-0001)", r.HostRespText);
        }

        [Fact]
        public void TerminalLog_IsFormattedIntoTheMerchantReceipt()
        {
            // The ping goes first so that the terminal log read next has a "ping request from POS"
            // line.
            _f.Send("TorvoTor", "29", "0");
            var r = _f.Send("TorvoTor", "31", "0");
            Assert.Equal("0", r.ResponseCode);
            Assert.StartsWith("Terminal ID:     TV047013\n", r.MerchantReceipt);
            Assert.Contains("Terminal LOG\n====================\n", r.MerchantReceipt);
            Assert.Contains(" ping request from POS\n", r.MerchantReceipt);
        }

        [Fact]
        public void SummaryKeepsTheBatch_SettlementClosesIt()
        {
            // The reply to this first 51 is not checked. The summary that follows counts only the
            // one 1000 sale, shown as NET 1 10.00.
            _f.Send("TorvoTor", "51", "0");
            _f.Send("TorvoTor", "00", "1000", q => q.InvoiceNumber = "T-BATCH");
            var summary = _f.Send("TorvoTor", "55", "0");
            Assert.Equal("0", summary.ResponseCode);
            Assert.Contains("SUMMARY REPORT", summary.MerchantReceipt);
            Assert.Contains("NET        1       10.00", summary.TerminalReceipt);
            Assert.Equal("000000471300", summary.MerchantID);

            // Settlement reports the same totals as the summary but leaves the batch empty, so the
            // 51 call after it reports NET 0 0.00.
            var settled = _f.Send("TorvoTor", "53", "0");
            Assert.Contains("SETTLEMENT REPORT", settled.MerchantReceipt);
            Assert.Contains("NET        1       10.00", settled.TerminalReceipt);
            Assert.Contains("NET        0        0.00", _f.Send("TorvoTor", "51", "0").TerminalReceipt);
        }

        [Fact]
        public void PartialApproval_IsApprovedAndFlagged()
        {
            // With 2010 the terminal approves half, 1005, sets IsPartialApproval and reports a tip
            // of 0.
            var r = _f.Send("TorvoTor", "00", "2010", q => q.InvoiceNumber = "T-PART");
            Assert.Equal("0", r.ResponseCode);
            Assert.True(r.IsPartialApproval);
            Assert.Equal("1005", r.ApprovedAmount);
            Assert.Equal("0", r.Tip);
        }

        [Fact]
        public void DeclineCancelAndUnknownAction_KeepTheirCodes()
        {
            var declined = _f.Send("TorvoTor", "00", "1551");
            Assert.Equal("51", declined.ResponseCode);
            Assert.Equal("Insufficient funds", declined.Verbiage);

            var cancelled = _f.Send("TorvoTor", "00", "1555");
            Assert.Equal("555", cancelled.ResponseCode);
            Assert.Equal("Transaction Cancelled", cancelled.Verbiage);

            // An action the processor doesn't handle gets -1, and the verbiage names the code.
            var unknown = _f.Send("TorvoTor", "77", "0");
            Assert.Equal("-1", unknown.ResponseCode);
            Assert.Equal("Unsupported functionality: 77", unknown.Verbiage);
        }

        [Fact]
        public void Reply_InTwoSegments_IsReadWhole()
        {
            // SerialPort points the processor at the relay SplitRelay opens in front of the
            // terminal's port. The test passes only if the reply read through it still holds the
            // merchant copy.
            var r = _f.Send("TorvoTor", "00", "1250", q => { q.SerialPort = PayLinq.Tests.ProcessorProcess.SplitRelay(_f.TerminalPorts["TorvoTor"]).ToString(); q.InvoiceNumber = "T-SPLIT"; });
            Assert.Equal("0", r.ResponseCode);
            Assert.Contains("MERCHANT COPY", r.MerchantReceipt);
        }

        [Fact]
        public void NoReplyWithinTransTO_IsAProcessingError()
        {
            // With amount 1298, no reply arrives within the 1000 TransTO, which gives 96.
            var r = _f.Send("TorvoTor", "00", "1298", q => q.TransTO = "1000");
            Assert.Equal("96", r.ResponseCode);
            Assert.Equal("Processing Error", r.Verbiage);
            // A free port with nothing listening gives the same 96 for a ping.
            Assert.Equal("96", _f.Send("TorvoTor", "29", "0", q => q.SerialPort = MiscFixture.FreePort().ToString()).ResponseCode);
        }
    }
}
