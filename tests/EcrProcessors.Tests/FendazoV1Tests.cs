/*
 * Sends transactions through FendazoV1Fixture to the FendazoV1 processor and checks the reply
 * fields, including this processor's own status codes and verbiage.
 */
using Xunit;

namespace EcrProcessors.Tests
{
    /// <summary>026 FendazoV1: its own status table, message-id invoices, void by auth code as 05/06.</summary>
    public class FendazoV1Tests : IClassFixture<FendazoV1Fixture>
    {
        readonly FendazoV1Fixture f;
        public FendazoV1Tests(FendazoV1Fixture fixture) { f = fixture; }

        [Fact]
        public void Purchase_sends_the_message_id_and_is_approved()
        {
            // The message id is overridden to 42, and the test expects invoice 4200000 for it,
            // with the full 1250 approved.
            var r = f.Send("00", "1250", q => q.MessageIdentifier = "42");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Equal("4200000", r.InvoiceNo);
            Assert.Equal("VISA", r.CardType);
        }

        [Fact]
        public void Ping_answers_when_the_terminal_replies()
        {
            Assert.Equal("0", f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void Refund_is_approved()
        {
            var r = f.Send("10", "350");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("350", r.ApprovedAmount);
        }

        [Fact]
        public void Void_of_a_refund_goes_by_its_auth_code()
        {
            var refund = f.Send("10", "360");
            // The void carries the refund's type and authorization code and returns the full 360;
            // repeating the same void gives 31, and an empty original type is refused with -1.
            var v = f.Send("30", "360", q => { q.VoidOrigTransType = "10"; q.VoidOrigAthCode = refund.AuthCode; });
            Assert.Equal("0", v.ResponseCode);
            Assert.Equal("360", v.ApprovedAmount);
            var again = f.Send("30", "360", q => { q.VoidOrigTransType = "10"; q.VoidOrigAthCode = refund.AuthCode; });
            Assert.Equal("31", again.ResponseCode);
            Assert.Equal("-1", f.Send("30", "360", q => q.VoidOrigTransType = "").ResponseCode);
        }

        [Fact]
        public void Batch_close_reads_the_multi_part_totals()
        {
            // A sale goes in first so the close has a transaction whatever order the tests run in.
            f.Send("00", "800");
            var close = f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
        }

        [Fact]
        public void Declines_and_cancels_pass_through_with_its_own_codes()
        {
            // The test expects amount 1051 to give status 10 "Decline" and amount 1052 to give
            // status 13 "Cancelled by User".
            var decline = f.Send("00", "1051");
            Assert.Equal("10", decline.ResponseCode);
            Assert.Equal("Decline", decline.Verbiage);
            var cancel = f.Send("00", "1052");
            Assert.Equal("13", cancel.ResponseCode);
            Assert.Equal("Cancelled by User", cancel.Verbiage);
        }
    }
}
