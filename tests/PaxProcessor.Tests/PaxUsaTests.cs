/*
 * Drives the PAXUSA processor processes that PaxFixture launches, sending serialized requests and
 * checking the parsed responses. The first argument of Send picks a launch configuration: both
 * tenders allowed, with dialog button 2 or button 1, debit only, or credit only with tip
 * prompting. Sales, voids and batches stay inside each running process across tests, so a test
 * that needs isolated totals sends to its own terminal port. The last test instead invokes the
 * processor's message handler inside the test process by reflection and reads its static fields.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;
using ZenbeVia;

namespace PaxProcessor.Tests
{
    /// <summary>028 PAXUSA through its MsgSvr, RequestProcessing and the POSLink stand-in.</summary>
    [Collection("pax")]
    public class PaxUsaTests
    {
        readonly PaxFixture _pax;

        public PaxUsaTests(PaxFixture pax)
        {
            _pax = pax;
        }

        /// <summary>
        /// Returns a fill callback that sets only CardType, leaving every other request default
        /// from PaxFixture.Send.
        /// </summary>
        static Action<ProcessorRequestParamCrDB> Card(string cardType)
        {
            return q => q.CardType = cardType;
        }

        [Fact]
        public void Sale_IsApprovedForTheRequestedAmount()
        {
            // Action "00" is a sale here. The test expects the invoice number to double as the
            // transaction reference that voids use later.
            var r = _pax.Send("pax", "00", "1234", Card("CR"));
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1234", r.ApprovedAmount);
            Assert.False(r.IsPartialApproval);
            Assert.Matches("^[0-9]{6}$", r.AuthCode);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("I", r.CardEntryMode);
            Assert.Equal("A0000000031010", r.EmvAid);
            Assert.NotEmpty(r.InvoiceNo);
            Assert.Equal(r.InvoiceNo, r.TransactionReferenceNumber);
        }

        [Fact]
        public void Return_IsApproved()
        {
            var r = _pax.Send("pax", "10", "2500", Card("CR"));
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("2500", r.ApprovedAmount);
        }

        [Fact]
        public void Void_ReversesTheSaleOnce_WithTheOriginalAuthCode()
        {
            var sale = _pax.Send("pax", "00", "4000", Card("CR"));
            Action<ProcessorRequestParamCrDB> voidSale = q =>
            {
                q.CardType = "CR";
                q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber;
                q.VoidOrigAthCode = "A1B2C3";
            };

            // The void carries no amount, yet 4000 comes back, taken from the original sale. The
            // auth code echoes the one the request supplied.
            var voided = _pax.Send("pax", "30", "", voidSale);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("4000", voided.ApprovedAmount);
            Assert.Equal("A1B2C3", voided.AuthCode);

            // The same void again finds no original, so a sale can be reversed only once.
            var again = _pax.Send("pax", "30", "", voidSale);
            Assert.Equal("200", again.ResponseCode);
            Assert.Equal("ORIGINAL NOT FOUND", again.Verbiage);
        }

        [Fact]
        public void TipAdjust_SetsTheTipOfTheOriginal()
        {
            var sale = _pax.Send("pax", "00", "2000", Card("CR"));

            // The tip is added to the original: 2000 + 300 gives 2300, and the invoice number
            // stays the sale's.
            var adjusted = _pax.Send("pax", "05", "", q => { q.OrigInvNum = sale.InvoiceNo; q.TipAmount = "300"; });
            Assert.Equal("0", adjusted.ResponseCode);
            Assert.Equal("2300", adjusted.ApprovedAmount);
            Assert.Equal("300", adjusted.Tip);
            Assert.Equal(sale.InvoiceNo, adjusted.InvoiceNo);

            // An invoice number that no sale produced is refused with 200.
            Assert.Equal("200", _pax.Send("pax", "05", "", q => { q.OrigInvNum = "999999"; q.TipAmount = "300"; }).ResponseCode);
        }

        [Fact]
        public void Force_IsACreditSale_WithTheTipInCents()
        {
            // A debit-only launch and no card type: force is always credit and never asks.
            var r = _pax.Send("pax-debit", "04", "1500", q => q.TipAmount = "2.50");
            // The tip arrives as dollars, "2.50", and comes back in cents: 250, added to 1500 for
            // 1750.
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("1750", r.ApprovedAmount);
            Assert.Equal("250", r.Tip);
        }

        [Fact]
        public void BatchClose_ReportsTheTotals_AndStartsTheNextBatch()
        {
            // Sending to port 20051 instead of the default 10009 keeps other tests' transactions
            // out of this batch's totals.
            const string terminal = "20051";
            _pax.Send("pax", "00", "1000", Card("CR"), terminal);
            _pax.Send("pax", "00", "600", Card("DB"), terminal);
            _pax.Send("pax", "10", "300", Card("CR"), terminal);
            var voided = _pax.Send("pax", "00", "900", Card("CR"), terminal);
            _pax.Send("pax", "30", "", q => { q.CardType = "CR"; q.VoidOrigTrxRefNumber = voided.TransactionReferenceNumber; }, terminal);

            // The receipt's CR LF line ends reach the service as LF (XML end-of-line handling).
            var closed = _pax.Send("pax", "51", "", null, terminal);
            // Credit counts the 1000 sale and the 300 return, 2 items for 1000 - 300 = 700. The
            // voided 900 sale is left out, and the single debit is 600.
            Assert.Equal("0", closed.ResponseCode);
            Assert.Equal("BATCH CLOSED", closed.HostRespText);
            Assert.Contains("Batch No:   1\n", closed.MerchantReceipt);
            Assert.Contains("Credit             2       700\n", closed.MerchantReceipt);
            Assert.Contains("Debit              1       600\n", closed.MerchantReceipt);

            // After the close, the report shows batch 2 with zero credit totals.
            var next = _pax.Send("pax", "53", "", null, terminal);
            Assert.Equal("0", next.ResponseCode);
            Assert.Contains("Batch No:   2\n", next.MerchantReceipt);
            Assert.Contains("Credit             0         0\n", next.MerchantReceipt);
        }

        [Fact]
        public void EbtVariants_UseTheEbtTender()
        {
            // IsEBT with no card type still gives an approved EBT sale.
            var sale = _pax.Send("pax", "00", "1800", q => q.IsEBT = true);
            Assert.Equal("0", sale.ResponseCode);
            Assert.Equal("EBT", sale.HostCardType);
            Assert.Equal("S", sale.CardEntryMode);

            Assert.Equal("0", _pax.Send("pax", "10", "900", q => q.IsEBT = true).ResponseCode);

            // A credit void does not find an EBT sale; the EBT void does.
            Assert.Equal("200", _pax.Send("pax", "30", "", q => { q.CardType = "CR"; q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber; }).ResponseCode);
            // Only a void flagged as EBT finds the EBT sale, and it reverses the full 1800.
            var voided = _pax.Send("pax", "30", "", q => { q.IsEBT = true; q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber; });
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("1800", voided.ApprovedAmount);
        }

        [Fact]
        public void CreditOrDebit_ComesFromTheRequest_ThenTheLaunchFlags()
        {
            // Lower-case "db" still selects debit. An explicit request card type overrides the
            // debit-only launch flags.
            Assert.Equal("DEBIT", _pax.Send("pax", "00", "1100", Card("db")).CardType);
            Assert.Equal("VISA", _pax.Send("pax-debit", "00", "1100", Card("CR")).CardType);
            // These customers press no button, so a dialog would cancel the sale.
            Assert.Equal("DEBIT", _pax.Send("pax-debit", "00", "1100").CardType);
            // A return on the credit-only launch gets credit without asking.
            Assert.Equal("VISA", _pax.Send("pax-credit-tip", "10", "1100").CardType);
        }

        [Fact]
        public void CreditOrDebit_IsAskedOnTheTerminal_WhenBothAreAllowed()
        {
            // The same sale resolves by dialog button: button 2 gives credit and button 1 gives
            // debit, for returns too.
            Assert.Equal("VISA", _pax.Send("pax", "00", "1200").CardType);
            Assert.Equal("DEBIT", _pax.Send("pax-button1", "00", "1200").CardType);
            Assert.Equal("DEBIT", _pax.Send("pax-button1", "10", "1200").CardType);

            // A dialog that gets no answer (here: no terminal address) cancels the transaction.
            var cancelled = _pax.Send("pax", "00", "1200", q => q.CompType = "");
            // An empty CompType leaves the dialog unanswered, and the result is reported as a user
            // cancel.
            Assert.Equal("200", cancelled.ResponseCode);
            Assert.Equal("User Cancelled", cancelled.Verbiage);
        }

        [Fact]
        public void Declines_AreAnswered200_WithTheTerminalAndHostTexts()
        {
            // The amount selects the outcome in the terminal process: 1051 declines with host code
            // 05, 1052 aborts and 1053 times out. A decline carries no auth code.
            var declined = _pax.Send("pax", "00", "1051", Card("CR"));
            Assert.Equal("200", declined.ResponseCode);
            Assert.Equal("DECLINED", declined.Verbiage);
            Assert.Equal("05", declined.HostRespCode);
            Assert.Equal("DO NOT HONOR", declined.HostRespText);
            Assert.True(string.IsNullOrEmpty(declined.AuthCode));

            Assert.Equal("ABORTED", _pax.Send("pax", "10", "1052", Card("DB")).Verbiage);
            Assert.Equal("TIMEOUT", _pax.Send("pax", "00", "1053", q => q.IsEBT = true).Verbiage);
        }

        [Fact]
        public void CreditSaleOf50OrMore_ReturnsTheSignature_AndLeavesNoFiles()
        {
            // The signature comes back inline as PNG data. The SigCapture folder exists but is
            // empty, so the file is not left behind.
            var signed = _pax.Send("pax", "00", "6000", Card("CR"));
            Assert.Equal("0", signed.ResponseCode);
            Assert.StartsWith("iVBORw0KGgo", signed.Signature);
            Assert.Equal("image/png", signed.MimeType);
            Assert.Equal("False", signed.SignatureReq);
            Assert.True(Directory.Exists(PaxFixture.SigCapture));
            Assert.Empty(Directory.GetFiles(PaxFixture.SigCapture));

            // No signature for a debit sale of the same amount, or for a credit sale of 4999, just
            // under 50.00.
            Assert.Equal("", _pax.Send("pax", "00", "6000", Card("DB")).Signature);
            Assert.Equal("", _pax.Send("pax", "00", "4999", Card("CR")).Signature);
        }

        [Fact]
        public void PromptForTip_LetsTheCustomerAddATip()
        {
            // The credit-tip launch prompts, and the customer's 300 tip raises 2000 to 2300. The
            // same sale on the plain launch keeps 2000.
            var tipped = _pax.Send("pax-credit-tip", "00", "2000");
            Assert.Equal("300", tipped.Tip);
            Assert.Equal("2300", tipped.ApprovedAmount);

            Assert.Equal("2000", _pax.Send("pax", "00", "2000", Card("CR")).ApprovedAmount);
        }

        [Fact]
        public void Mistakes_AreRefused()
        {
            // An unknown action answers -1, with the action code in the message.
            var unsupported = _pax.Send("pax", "17", "100");
            Assert.Equal("-1", unsupported.ResponseCode);
            Assert.Equal("Unsupported functionality: 17", unsupported.Verbiage);

            // A non-numeric TerminalTransCounter is refused locally with -1.
            Assert.Equal("-1", _pax.Send("pax", "00", "100", q => { q.CardType = "CR"; q.CustomValue.TerminalTransCounter = "abc"; }).ResponseCode);

            // With a card type given, no dialog is shown, so the empty address surfaces as a
            // connect error instead of a user cancel.
            var unreachable = _pax.Send("pax", "00", "100", q => { q.CardType = "CR"; q.CompType = ""; });
            Assert.Equal("200", unreachable.ResponseCode);
            Assert.StartsWith("CONNECT ERROR", unreachable.Verbiage);
        }

        [Fact]
        public void ConfigurationUpdate_ChangesOnlyTheSettingsItCarries()
        {
            // Loads the processor's Program type into the test process; true makes a missing type
            // throw instead of returning null.
            Type program = Type.GetType("ca.renvolia.paymentprocessors.PAXUSA.Program, ca.renvolia.paymentprocessors.PAXUSA", true);
            const BindingFlags statics = BindingFlags.Static | BindingFlags.NonPublic;
            // Calls the private static message handler with a null sender and a Configuration
            // event carrying the update's XML, as a received message would.
            Action<ProcessorRuntimeConfigurationUpdate> raise = update => program.GetMethod("cMsgListener_MessageProcessor", statics)
                .Invoke(null, new object[] { null, new MsgDataEvent(MsgDataEvent.MsgType.Configuration, update.Xml) });
            Func<string, object> field = name => program.GetField(name, statics).GetValue(null);

            var offline = new ProcessorRuntimeConfigurationUpdate();
            offline.SetUseOfflineMode(true);
            offline.SetUseManualCardEntryMode(true);
            raise(offline);
            // Offline mode sets _isOnline to false, and manual card entry sets _manualTransaction.
            Assert.Equal(false, field("_isOnline"));
            Assert.Equal(true, field("_manualTransaction"));

            // A register id for manual entry turns the general manual mode off; the offline flag stays as it was.
            var register = new ProcessorRuntimeConfigurationUpdate();
            register.SetManualEntryModeForRegisterId("R7");
            raise(register);
            // Field names are read exactly as the processor spells them.
            Assert.Equal("R7", field("_manualTransactionForRegisister"));
            Assert.Equal(false, field("_manualTransaction"));
            Assert.Equal(false, field("_isOnline"));
        }
    }
}
