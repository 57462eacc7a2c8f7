/*
 * Exercises the IngenicoTETRA processor, where invoice numbers tie transactions together: the
 * completion finds the preauth by OrigInvNum and the void finds the sale by VoidOrigInvoiceNo. The
 * fixture is shared by the class, so invoices and the batch persist between tests. Unlike
 * GlobalV2, a decline comes back as 303 and a lost link as 304.
 */
using Xunit;

namespace EcrProcessors.Tests
{
    /// <summary>023 IngenicoTETRA: its own socket, GS and RS records, "990" for incomplete messages, "91" recovery.</summary>
    public class IngenicoTETRATests : IClassFixture<IngenicoTETRAFixture>
    {
        readonly IngenicoTETRAFixture f;
        public IngenicoTETRATests(IngenicoTETRAFixture fixture) { f = fixture; }

        [Fact]
        public void Purchase_carries_the_invoice_number_and_is_approved()
        {
            // The invoice number sent with the purchase must come back in InvoiceNo.
            var r = f.Send("00", "1250", q => q.InvoiceNumber = "555");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Equal("555", r.InvoiceNo);
            Assert.Equal("VISA", r.CardType);
        }

        [Fact]
        public void Ebt_purchase_and_ebt_refund_are_approved_as_ebt()
        {
            Assert.Equal("EBTFOODSTAMP", f.Send("00", "1500", q => q.IsEBT = true).CardType);
            var refund = f.Send("10", "300", q => q.IsEBT = true);
            Assert.Equal("0", refund.ResponseCode);
            Assert.Equal("EBTFOODSTAMP", refund.CardType);
        }

        [Fact]
        public void Refund_is_approved()
        {
            var r = f.Send("10", "250", q => q.InvoiceNumber = "600");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("250", r.ApprovedAmount);
        }

        [Fact]
        public void Preauth_then_completion_by_original_invoice()
        {
            var pre = f.Send("17", "4000", q => q.InvoiceNumber = "700");
            Assert.Equal("0", pre.ResponseCode);
            // The completion carries no amount, so the 4000 comes from the preauth stored under
            // invoice 700.
            var completion = f.Send("18", "", q => q.OrigInvNum = "700");
            Assert.Equal("0", completion.ResponseCode);
            Assert.Equal("4000", completion.ApprovedAmount);
            Assert.Equal(pre.AuthCode, completion.AuthCode);
        }

        [Fact]
        public void Void_by_invoice_and_refusal_of_other_original_types()
        {
            f.Send("00", "900", q => q.InvoiceNumber = "800");
            var v = f.Send("30", "", q => { q.VoidOrigTransType = "00"; q.VoidOrigInvoiceNo = "800"; });
            Assert.Equal("0", v.ResponseCode);
            Assert.Equal("900", v.ApprovedAmount);
            // A second void of invoice 800 finds nothing left and answers 14, and original type 17
            // is refused with -1.
            Assert.Equal("14", f.Send("30", "", q => q.VoidOrigInvoiceNo = "800").ResponseCode);
            Assert.Equal("-1", f.Send("30", "", q => q.VoidOrigTransType = "17").ResponseCode);
        }

        [Fact]
        public void Batch_close_reads_the_RS_records_then_auto_close_finds_it_empty()
        {
            f.Send("00", "1000", q => q.InvoiceNumber = "900");
            // The purchase under invoice 900 keeps the batch from being empty, so the close
            // returns a batch number and the auto close after it answers 15.
            var close = f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
            Assert.False(string.IsNullOrEmpty(close.BatchNo));
            Assert.Equal("15", f.Send("58", "").ResponseCode);
        }

        [Fact]
        public void Ping_answers_when_the_terminal_replies_30()
        {
            Assert.Equal("0", f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void Declines_map_to_303_and_cancels_pass_through()
        {
            // The decline from 1051 is mapped to 303, while the cancel from 1052 keeps the
            // terminal's 12.
            var r = f.Send("00", "1051");
            Assert.Equal("303", r.ResponseCode);
            Assert.Equal("Decline By Card Online", r.Verbiage);
            Assert.Equal("12", f.Send("00", "1052").ResponseCode);
        }

        [Fact]
        public void A_reset_link_is_recovered_with_91_or_reported_as_304()
        {
            // With 1291 the link resets during the purchase, and the 91 recovery still returns the
            // approval with the invoice. With 1292 recovery fails and the reply is 304.
            var recovered = f.Send("00", "1291", q => q.InvoiceNumber = "991");
            Assert.Equal("0", recovered.ResponseCode);
            Assert.Equal("1291", recovered.ApprovedAmount);
            Assert.Equal("991", recovered.InvoiceNo);
            var lost = f.Send("00", "1292", q => q.InvoiceNumber = "992");
            Assert.Equal("304", lost.ResponseCode);
            Assert.Equal("Communication Error - Check if transaction completed on Payment Terminal", lost.Verbiage);
        }
    }
}
