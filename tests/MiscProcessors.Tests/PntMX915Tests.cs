/*
 * Drives the PntMX915 processor against the MX terminal run by MiscFixture, with Label registered
 * on that terminal the first time the class is constructed. The class's Send wraps the fixture's
 * Send: it fills the label, the key that Register returned and a counter that rises by three on
 * each call. It then applies the test's own changes, so one field can be overridden to provoke a
 * refusal. Terminal state such as the open batch and the last payment carries across tests, so
 * tests that depend on it first create what they need.
 */
using System;
using Xunit;
using ZenbeVia;

namespace MiscProcessors.Tests
{
    /// <summary>043 PntMX915 against the XML session terminal stand-in, with a MAC label registered on it.</summary>
    [Collection("misc")]
    public class PntMX915Tests
    {
        const string Label = "P_MISC043";
        /// <summary>
        /// Static because xUnit builds a new instance for each test; the key and the counter must
        /// last for the whole run.
        /// </summary>
        static string _key;
        static int _counter = 100;
        readonly MiscFixture _f;

        public PntMX915Tests(MiscFixture f)
        {
            _f = f;
            // Only the first instance registers; tests run one at a time (the assembly disables
            // parallelization), so the check cannot race.
            if (_key == null)
                _key = f.Mx.Register(Label);
        }

        /// <summary>Sends with the label, key and next counter as the service fills them from tblTerminalKey (three counters a job).</summary>
        ProcessorResponseParam Send(string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            return _f.Send("PntMX915", action, amount, q =>
            {
                q.CustomValue.TerminalUsageAuthKey = Label;
                q.CustomValue.TerminalUsageAuthKey2 = _key;
                // Each job uses three counters: starting from 100, the first call sends 103 and
                // the next 106.
                q.CustomValue.TerminalTransCounter = (_counter += 3).ToString();
                // Runs after the defaults, so a test's changes win.
                if (fill != null)
                    fill(q);
            });
        }

        [Fact]
        public void Sale_IsApprovedInASession()
        {
            var r = Send("00", "1234");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1234", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("I", r.CardEntryMode);
            Assert.Equal(6, r.AuthCode.Length);
            Assert.Equal("False", r.SignatureReq);
            // The receipt shows the amount 1234 as 12.34.
            Assert.Contains("AMOUNT 12.34\n", r.TerminalReceipt);
        }

        [Fact]
        public void Refund_SendsThePaymentTypeOfTheChargeType()
        {
            // ChargeType "D" makes the refund a debit payment, and CvmResult 1 comes back.
            var debit = Send("10", "500", q => q.CustomValue.ChargeType = "D");
            Assert.Equal("0", debit.ResponseCode);
            Assert.Equal("500", debit.ApprovedAmount);
            Assert.Equal("DEBIT", debit.CardType);
            Assert.Equal("1", debit.CvmResult);

            var credit = Send("10", "700", q => q.CustomValue.ChargeType = "C");
            Assert.Equal("0", credit.ResponseCode);
            Assert.Equal("VISA", credit.CardType);
        }

        [Fact]
        public void Void_ByCtroutd_IsApprovedOnce_ThenNotFound()
        {
            var sale = Send("00", "3000");
            // The sale is named by its InvoiceNo, and the void returns the sale's AuthCode.
            var voided = Send("30", "3000", q => q.VoidOrigInvoiceNo = sale.InvoiceNo);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("3000", voided.ApprovedAmount);
            Assert.Equal(sale.AuthCode, voided.AuthCode);

            var again = Send("32", "3000", q => q.VoidOrigInvoiceNo = sale.InvoiceNo);
            // The second attempt finds nothing to act on and returns code 20.
            Assert.Equal("20", again.ResponseCode);
            Assert.Equal("TRANSACTION NOT FOUND", again.Verbiage);
        }

        [Fact]
        public void LastTransaction_DescribesTheLastPayment()
        {
            var refund = Send("10", "900", q => q.CustomValue.ChargeType = "C");
            var r = Send("56", "0");
            Assert.Equal("0", r.ResponseCode);
            // Verbiage carries the action code of the last payment, here "10" for the refund,
            // along with its amount, invoice and auth code.
            Assert.Equal("10", r.Verbiage);
            Assert.Equal("900", r.ApprovedAmount);
            Assert.Equal(refund.InvoiceNo, r.InvoiceNo);
            Assert.Equal(refund.AuthCode, r.AuthCode);
        }

        [Fact]
        public void Settle_TotalsTheBatch_ThenAnEmptyBatchIsRefused()
        {
            // Settles whatever earlier tests left, so the batch then holds only the next two jobs;
            // its result is not checked.
            Send("51", "0");
            Send("00", "2500");
            Send("10", "400", q => q.CustomValue.ChargeType = "C");
            var settled = Send("51", "0");
            Assert.Equal("0", settled.ResponseCode);
            // The net total is the sale minus the refund: 2500 - 400 = 2100.
            Assert.Equal("2100", settled.ApprovedAmount);

            var empty = Send("51", "0");
            Assert.Equal("21", empty.ResponseCode);
            Assert.Equal("NO TRANSACTIONS TO SETTLE", empty.Verbiage);
        }

        [Fact]
        public void Ping_OnlyConnects()
        {
            // Goes through the fixture's Send directly, with no label, key or counter filled in.
            Assert.Equal("0", _f.Send("PntMX915", "29", "0").ResponseCode);
        }

        [Fact]
        public void DeclineAndCancel_PassTheTerminalCodesThrough()
        {
            var declined = Send("00", "1551");
            Assert.Equal("6", declined.ResponseCode);
            Assert.Equal("0", declined.ApprovedAmount);

            var cancelled = Send("00", "1555");
            Assert.Equal("23", cancelled.ResponseCode);
            Assert.Equal("CANCELLED BY CUSTOMER", cancelled.Verbiage);
        }

        [Fact]
        public void WrongKey_ReusedCounter_AndUnknownLabel_AreRefusedBySession()
        {
            // Only the key field is replaced; the label and counter stay as Send fills them.
            var wrongKey = Send("00", "100", q => q.CustomValue.TerminalUsageAuthKey2 = Convert.ToBase64String(new byte[32]));
            Assert.Equal("59", wrongKey.ResponseCode);
            Assert.Equal("MAC VERIFICATION FAILED", wrongKey.Verbiage);

            // Counter 1 is lower than every counter already sent, and the terminal refuses it with
            // 58.
            var replay = Send("00", "100", q => q.CustomValue.TerminalTransCounter = "1");
            Assert.Equal("58", replay.ResponseCode);

            // A label never registered on the terminal gets 57.
            Assert.Equal("57", Send("00", "100", q => q.CustomValue.TerminalUsageAuthKey = "P_NOBODY").ResponseCode);
        }

        [Fact]
        public void MissingCounter_NoReplyInTime_AndNoTerminal_KeepTheirCodes()
        {
            // An empty counter is refused with -1, and so is a reply that does not arrive within
            // the shortened 1000 timeout.
            Assert.Equal("-1", Send("00", "100", q => q.CustomValue.TerminalTransCounter = "").ResponseCode);
            Assert.Equal("-1", Send("00", "1298", q => q.TransTO = "1000").ResponseCode);

            // A free port has no listener, so connecting fails and the processor reports code 200.
            var noTerminal = Send("00", "100", q => q.SerialPort = MiscFixture.FreePort().ToString());
            Assert.Equal("200", noTerminal.ResponseCode);
            Assert.Equal("The payment terminal is not responding", noTerminal.Verbiage);
        }
    }
}
