using System;
using System.Diagnostics;
using Xunit;

namespace OmniBridge.Tests
{
    /// <summary>Cashier jobs through 027's MsgSvr and RequestProcessing: LOCAL to the Android terminal over TCP, CLOUD over PATHWAY.</summary>
    [Collection("omni")]
    public class CashierTests
    {
        readonly OmniFixture _f;
        public CashierTests(OmniFixture f) { _f = f; }

        /// <summary>
        /// Drops the first six digits of the tick count and prefixes 6000. Each call therefore
        /// gives a new card number, and a gift card test starts from a card with no balance.
        /// </summary>
        static string NewCard() { return "6000" + DateTime.Now.Ticks.ToString().Substring(6); }

        [Fact]
        public void Local_Purchase_ReturnsTheTerminalsReply()
        {
            var r = _f.Send(_f.LocalPort, "00", "1234");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1234", r.ApprovedAmount);
            Assert.Matches("^[0-9]{6}$", r.AuthCode);
            Assert.NotEmpty(r.TransactionReferenceNumber);
        }

        [Fact]
        public void Local_GiftCard_ActivateFundBalance()
        {
            string card = NewCard();
            // Activation with 5000 and then funding with 1500 leaves 6500, which the balance
            // enquiry then reports.
            Assert.Equal("5000", _f.Send(_f.LocalPort, "33", "5000", q => q.CardNumber = card).CardBalance);
            Assert.Equal("6500", _f.Send(_f.LocalPort, "01", "1500", q => q.CardNumber = card).CardBalance);
            var balance = _f.Send(_f.LocalPort, "20", "0", q => q.CardNumber = card);
            Assert.Equal("0", balance.ResponseCode);
            Assert.Equal("6500", balance.CardBalance);
        }

        [Fact]
        public void Local_Refund_ThenVoidOfIt_ThenTheVoidAgainIsRefused()
        {
            var refund = _f.Send(_f.LocalPort, "10", "700");
            Assert.Equal("700", refund.ApprovedAmount);
            // The void names the refund by its TransactionReferenceNumber, not by amount. The
            // amount sent is 0, and the approved 700 comes from the refund.
            var voided = _f.Send(_f.LocalPort, "30", "0", q => q.VoidOrigTrxRefNumber = refund.TransactionReferenceNumber);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("700", voided.ApprovedAmount);
            // A second void of the same reference is refused with 12.
            Assert.Equal("12", _f.Send(_f.LocalPort, "30", "0", q => q.VoidOrigTrxRefNumber = refund.TransactionReferenceNumber).ResponseCode);
        }

        [Fact]
        public void Cloud_Purchase_SendsTheAmountInCents()
        {
            // The cloud side accepts the amount in dollars, 19.99, and the reply gives 1999.
            var r = _f.Send(_f.CloudPort, "00", "19.99");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1999", r.ApprovedAmount);
            Assert.Matches("^[0-9]{6}$", r.AuthCode);
        }

        [Fact]
        public void Cloud_Purchase_WithoutTransTO_WaitsTheDefaultTimeForTheResult()
        {
            // An empty TransTO replaces the fixture's 20000, so the processor waits its own
            // default time and still gets the result.
            var r = _f.Send(_f.CloudPort, "00", "2345", q => q.TransTO = "");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("2345", r.ApprovedAmount);
        }

        [Fact]
        public void Cloud_Purchase_AfterThePathwayLinkClosed_IsSentOnceTheNewLinkOpens()
        {
            // RestartRelay stops and restarts the relay without telling the processor. This
            // purchase succeeds only once the processor has opened a new link.
            _f.RestartRelay();
            var r = _f.Send(_f.CloudPort, "00", "1575");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1575", r.ApprovedAmount);
        }

        [Fact]
        public void Cloud_GiftCard_ActivateFundBalance()
        {
            string card = NewCard();
            Assert.Equal("3000", _f.Send(_f.CloudPort, "33", "3000", q => q.CardNumber = card).CardBalance);
            Assert.Equal("4000", _f.Send(_f.CloudPort, "01", "1000", q => q.CardNumber = card).CardBalance);
            var balance = _f.Send(_f.CloudPort, "20", "0", q => q.CardNumber = card);
            Assert.Equal("0", balance.ResponseCode);
            Assert.Equal("4000", balance.CardBalance);
        }

        [Fact]
        public void Cloud_Refund_ThenVoidOfIt()
        {
            // PW2 is the second terminal id the fixture's relay is started with, next to the
            // default PW1.
            var refund = _f.Send(_f.CloudPort, "10", "800", q => q.PathwayId = "PW2");
            Assert.Equal("800", refund.ApprovedAmount);
            var voided = _f.Send(_f.CloudPort, "30", "0", q => { q.PathwayId = "PW2"; q.VoidOrigTrxRefNumber = refund.TransactionReferenceNumber; });
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("800", voided.ApprovedAmount);
        }

        [Fact]
        public void Local_BadTerminalAddress_IsRefusedBeforeAnyConnection()
        {
            // CompType carries the terminal address. A host name in place of an IP is refused with
            // -1 and a message naming the address and TerminalPort.
            var r = _f.Send(_f.LocalPort, "00", "1234", q => q.CompType = "terminal.local");
            Assert.Equal("-1", r.ResponseCode);
            Assert.Equal("Invalid Terminal IP (terminal.local) or Port (" + _f.TerminalPort + ")", r.Verbiage);
        }

        [Fact]
        public void Local_TerminalNotListening_Is314()
        {
            // A free port with nothing listening on it gives 314.
            var r = _f.Send(_f.LocalPort, "00", "1234", q => q.SerialPort = OmniFixture.FreePort().ToString());
            Assert.Equal("314", r.ResponseCode);
            Assert.Equal("The payment terminal is not responding", r.Verbiage);
        }

        [Fact]
        public void Cloud_WithoutPathwayId_IsNotCompleted()
        {
            // An empty PathwayId stops a cloud request with 306, and the message names the missing
            // field.
            var r = _f.Send(_f.CloudPort, "00", "1234", q => q.PathwayId = "");
            Assert.Equal("306", r.ResponseCode);
            Assert.Equal("Required configuration information missing for transaction (PathwayId)", r.Verbiage);
        }

        [Fact]
        public void Cloud_OfflineTerminal_IsAnsweredFromThePathwayError_WithoutWaitingForTheTimeout()
        {
            var watch = Stopwatch.StartNew();
            // PW9 is not among the relay's terminal ids. The PATHWAY 404 comes back as 304, and
            // the stopwatch checks it arrived well inside the 20000 TransTO.
            var r = _f.Send(_f.CloudPort, "00", "1234", q => q.PathwayId = "PW9");
            Assert.Equal("304", r.ResponseCode);
            Assert.Equal("PATHWAY error 404", r.Verbiage);
            Assert.True(watch.ElapsedMilliseconds < 10000);
        }
    }
}
