/*
 * Sends actions to the GlobalUPA processor through MiscFixture.Send, which starts the processor
 * exe once and points it at the UPA terminal run by the fixture. Actions are two-digit strings:
 * "00" sale, "10" refund, "30" void, "51" end of day, while "29" is refused. Particular amounts
 * make the terminal answer in particular ways, and the tests pin the codes and texts the processor
 * maps those answers to. One test starts a separate processor process under a French locale and
 * builds its requests directly.
 */
using System.Collections.Generic;
using PayLinq.Tests;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

namespace MiscProcessors.Tests
{
    /// <summary>018 GlobalUPA against the framed JSON terminal stand-in.</summary>
    [Collection("misc")]
    public class GlobalUPATests
    {
        /// <summary>
        /// The fixture is shared by the whole "misc" collection, so terminal state such as the open
        /// batch carries over between tests.
        /// </summary>
        readonly MiscFixture _f;

        public GlobalUPATests(MiscFixture f)
        {
            _f = f;
        }

        [Fact]
        public void Sale_WithTip_IsApproved()
        {
            var r = _f.Send("GlobalUPA", "00", "1234", q => q.TipAmount = "100");
            Assert.Equal("0", r.ResponseCode);
            // The approved amount includes the tip: 1234 + 100 = 1334.
            Assert.Equal("1334", r.ApprovedAmount);
            Assert.Equal("100", r.Tip);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("I", r.CardEntryMode);
            Assert.Equal(6, r.AuthCode.Length);
            Assert.Equal("APPROVAL", r.Verbiage);
            Assert.NotEmpty(r.TransactionReferenceNumber);
        }

        [Fact]
        public void Refund_IsApproved_AsDebitWhenTheCardGroupIsDebit()
        {
            var r = _f.Send("GlobalUPA", "10", "502");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("502", r.ApprovedAmount);
            Assert.Equal("DEBIT", r.CardType);
            Assert.Equal("C", r.CardEntryMode);
        }

        [Fact]
        public void Void_ByTranNo_IsApprovedOnce_ThenTransactionMissing()
        {
            var sale = _f.Send("GlobalUPA", "00", "4000");
            // The void names the sale by the reference number the sale returned.
            var voided = _f.Send("GlobalUPA", "30", "4000", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("4000", voided.ApprovedAmount);

            var again = _f.Send("GlobalUPA", "30", "4000", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            // Voiding the same reference again fails with code 12, so a void applies only once.
            Assert.Equal("12", again.ResponseCode);
            Assert.Equal("Transaction not found", again.Verbiage);
        }

        [Fact]
        public void EndOfDay_ClosesTheBatch_ThenAnEmptyBatchMapsToNoOpenBatch()
        {
            // A sale first guarantees the batch is not empty, whatever earlier tests did to it.
            _f.Send("GlobalUPA", "00", "700");
            var closed = _f.Send("GlobalUPA", "51", "0");
            Assert.Equal("0", closed.ResponseCode);
            Assert.Equal("BATCH CLOSED", closed.Verbiage);

            // Closing again at once finds an empty batch, which maps to code 30.
            var empty = _f.Send("GlobalUPA", "51", "0");
            Assert.Equal("30", empty.ResponseCode);
            Assert.Equal("Empty batch", empty.Verbiage);
        }

        [Fact]
        public void HostDecline_KeepsTheGatewayCode_AndCancelMapsToCancelledOnPinpad()
        {
            var declined = _f.Send("GlobalUPA", "00", "1551");
            // The gateway's decline code is passed through as is, and ApprovedAmount is 0.
            Assert.Equal("51", declined.ResponseCode);
            Assert.Equal("DECLINED", declined.HostRespText);
            Assert.Equal("0", declined.ApprovedAmount);

            var cancelled = _f.Send("GlobalUPA", "00", "1555");
            // A customer cancel on the pinpad maps to code 300.
            Assert.Equal("300", cancelled.ResponseCode);
            Assert.Equal("Transaction cancelled by the customer", cancelled.Verbiage);
        }

        [Fact]
        public void ResultWithoutReady_EndsAsProcessTimeout()
        {
            // The transaction timeout is cut to 1500, and the exchange ends as code 9.
            var r = _f.Send("GlobalUPA", "00", "1297", q => q.TransTO = "1500");
            Assert.Equal("9", r.ResponseCode);
            Assert.Equal("Communication Timeout", r.Verbiage);
        }

        [Fact]
        public void AmountsKeepTheirDecimalPoint_WhenTheProcessorRunsInAFrenchLocale()
        {
            int port = MiscFixture.FreePort();
            var french = new Dictionary<string, string> { { "LANG", "fr_CA.UTF-8" }, { "LC_ALL", "fr_CA.UTF-8" } };
            // A private process on its own port, so the locale variables do not reach the
            // fixture's shared processes; the argument string matches the fixture's without the
            // Allow pairs.
            var process = ProcessorProcess.Start("GlobalUPA.exe", "\"" + port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3\"", port, french);
            try
            {
                foreach (var job in new[] { new[] { "00", "1234" }, new[] { "10", "502" } })
                {
                    // Built by hand because the fixture's Send always targets the fixture's own
                    // process; ids include the amount so the two jobs differ.
                    var request = new ProcessorRequestParamCrDB
                    {
                        MessageIdentifier = "000000081" + job[1], Action = job[0], Amount = job[1], TransTO = "5000",
                        CompType = "127.0.0.1", SerialPort = _f.TerminalPorts["GlobalUPA"].ToString(), CardType = "",
                        RenvoliaTransactionId = "000977" + job[1] + "000000",
                    };
                    var r = new ProcessorResponseParam();
                    r.DeSerializeXMLResponse(ProcessorTestClient.Send(port, request.SerializeRequest(), 30000));
                    Assert.Equal("0", r.ResponseCode);
                    // Under the French locale the amount comes back exactly as sent.
                    Assert.Equal(job[1], r.ApprovedAmount);
                }
            }
            finally
            {
                // Stopped in finally, so a failed assertion does not leave the process running.
                ProcessorProcess.Stop(process);
            }
        }

        [Fact]
        public void ShortTransactionId_AndUnsupportedAction_AreRefused()
        {
            // A five-character transaction id is refused with -1.
            Assert.Equal("-1", _f.Send("GlobalUPA", "00", "100", q => q.RenvoliaTransactionId = "12345").ResponseCode);
            var ping = _f.Send("GlobalUPA", "29", "0");
            Assert.Equal("-1", ping.ResponseCode);
            // An unsupported action is refused with -1, and the action code is named in Verbiage.
            Assert.Equal("Unsupported functionality: 29", ping.Verbiage);
        }
    }
}
