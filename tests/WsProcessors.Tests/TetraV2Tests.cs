/*
 * Runs the tsi processor through the shared "ws" fixture in the same way, sending action codes and
 * amounts and checking the parsed response. Several tests rely on the terminal's last transaction:
 * recall results are compared with the previous sale, so the order of sends within a test and the
 * one-second wait matter. One test starts its own terminal so that it has no history at all.
 */
using System.Threading;
using Xunit;

namespace WsProcessors.Tests
{
    /// <summary>024 TetraV2 against the TSI-style terminal stand-in (ws://127.0.0.1:port/tsi/v1/payment).</summary>
    [Collection("ws")]
    public class TetraV2Tests
    {
        readonly WsFixture _ws;

        public TetraV2Tests(WsFixture ws)
        {
            _ws = ws;
        }

        [Fact]
        public void Sale_IsApprovedWithTheTerminalsDateAndTime()
        {
            var r = _ws.Send("tsi", "00", "1234");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1234", r.ApprovedAmount);
            Assert.Equal(6, r.AuthCode.Length);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("I", r.CardEntryMode);
            // Only the shape is checked: two digits, two digits and four digits separated by
            // slashes.
            Assert.Matches(@"^\d\d/\d\d/\d{4}$", r.TransDate);
        }

        [Fact]
        public void EbtRefund_IsApprovedAsFoodStamp()
        {
            var r = _ws.Send("tsi", "10", "300", q => q.IsEBT = true);
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("300", r.ApprovedAmount);
            // With IsEBT set, the response carries its own card type and entry mode, unlike the
            // card sale above.
            Assert.Equal("EBTFOODSTAMP", r.CardType);
            Assert.Equal("S", r.CardEntryMode);
        }

        [Fact]
        public void Void_OfTheSaleReference_IsApproved_UnknownReferenceIsNotFound()
        {
            var sale = _ws.Send("tsi", "00", "4000");
            var voided = _ws.Send("tsi", "30", "", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("4000", voided.ApprovedAmount);

            // Repeating the void with the now voided reference gives "306" here, where the NUA
            // processor answers "12".
            var missing = _ws.Send("tsi", "30", "", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("306", missing.ResponseCode);
        }

        [Fact]
        public void Settlement_ClosesTheBatch_ThenReportsItEmpty()
        {
            _ws.Send("tsi", "00", "700");
            Assert.Equal("Approved", _ws.Send("tsi", "51", "").Verbiage);
            var empty = _ws.Send("tsi", "51", "");
            Assert.Equal("0", empty.ResponseCode);
            Assert.Equal("Batch Empty", empty.Verbiage);
        }

        [Fact]
        public void ResultStatuses_MapDeclineCancelAndInputTimeout()
        {
            Assert.Equal("303", _ws.Send("tsi", "00", "1051").ResponseCode);
            Assert.Equal("300", _ws.Send("tsi", "00", "1052").ResponseCode);
            Assert.Equal("305", _ws.Send("tsi", "00", "1053").ResponseCode);
        }

        [Fact]
        public void FunctionNotCompleted_IsRecoveredByRecallingTheLastTransaction()
        {
            Thread.Sleep(1100); // the recall check compares date and time to the second with the previous sale
            var r = _ws.Send("tsi", "00", "1054");
            Assert.Equal("0", r.ResponseCode);
            // The approved amount equals this sale's 1054, so the result reported is this sale's
            // and not the previous one's.
            Assert.Equal("1054", r.ApprovedAmount);
        }

        [Fact]
        public void Timeout_RecallReturningThePreviousSale_IsProcessTimeout()
        {
            // This approved sale becomes the terminal's last transaction, which the recall for the
            // next request then returns.
            Assert.Equal("0", _ws.Send("tsi", "00", "900").ResponseCode);
            // TransTO - 15 s leaves 1 s for the result, which never comes.
            var r = _ws.Send("tsi", "00", "1055", q => q.TransTO = "16000");
            // The recall returned the 900 sale rather than this one, so the processor reports "9"
            // with the recall failure in the verbiage.
            Assert.Equal("9", r.ResponseCode);
            Assert.Contains("RECALL failed", r.Verbiage);
        }

        [Fact]
        public void TerminalRefusal_WithNothingToRecall_IsCommunicationError()
        {
            // A new terminal process has no last transaction, so after a refusal there is nothing
            // to recall.
            int freshTerminal = _ws.StartTerminal();
            var r = _ws.Send("tsi", "00", "0", q => q.SerialPort = freshTerminal.ToString());
            Assert.Equal("304", r.ResponseCode);
        }

        [Fact]
        public void UnreachableTerminal_IsTerminalNotResponding()
        {
            Assert.Equal("314", _ws.Send("tsi", "00", "100", q => q.SerialPort = "1").ResponseCode);
        }

        [Fact]
        public void UnsupportedAction_IsNotSupported()
        {
            var r = _ws.Send("tsi", "29", "");
            // Unknown actions give "310" here, and the verbiage names the action.
            Assert.Equal("310", r.ResponseCode);
            Assert.Equal("Unsupported functionality: 29", r.Verbiage);
        }
    }
}
