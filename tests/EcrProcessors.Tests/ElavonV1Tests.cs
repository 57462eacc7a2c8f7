/*
 * Sends each transaction through ElavonV1Fixture to its own ElavonV1 processor and terminal, then
 * checks the fields parsed from the reply, using the fixture's MMddyy terminal date form.
 */
using Xunit;

namespace EcrProcessors.Tests
{
    /// <summary>011 ElavonV1: every terminal frame, intermediate ones included, is acknowledged with "990".</summary>
    public class ElavonV1Tests : IClassFixture<ElavonV1Fixture>
    {
        readonly ElavonV1Fixture f;
        public ElavonV1Tests(ElavonV1Fixture fixture) { f = fixture; }

        [Fact]
        public void Sale_is_approved_for_the_requested_amount()
        {
            // A 1250 sale should come back approved in full with a six-digit authorization code,
            // and its date in the local short date form.
            var r = f.Send("00", "1250");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
            Assert.Matches("^[0-9]{6}$", r.AuthCode);
            Assert.Equal(System.DateTime.Now.ToShortDateString(), r.TransDate);
        }

        [Fact]
        public void Refund_is_approved()
        {
            var r = f.Send("10", "300");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("300", r.ApprovedAmount);
        }

        [Fact]
        public void Void_cancels_the_last_transaction_and_refuses_other_original_types()
        {
            // Voiding original type 10 right after a refund should return that refund's
            // authorization code, while original type 04 is refused with -1.
            var refund = f.Send("10", "450");
            var v = f.Send("30", "", q => q.VoidOrigTransType = "10");
            Assert.Equal("0", v.ResponseCode);
            Assert.Equal(refund.AuthCode, v.AuthCode);
            Assert.Equal("-1", f.Send("30", "", q => q.VoidOrigTransType = "04").ResponseCode);
        }

        [Fact]
        public void Ping_answers_when_the_terminal_replies_30()
        {
            Assert.Equal("0", f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void Batch_close_reads_the_multi_part_totals()
        {
            // A sale goes in first so the batch holds something whatever order the tests run in; a
            // second close right after should give 15.
            f.Send("00", "800");
            var close = f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
            Assert.False(string.IsNullOrEmpty(close.BatchNo));
            Assert.Equal("15", f.Send("51", "").ResponseCode);
        }

        [Fact]
        public void Host_decline_gives_status_10()
        {
            // The test expects amount 1051 to come back as status 10 with this processor's decline
            // text.
            var r = f.Send("00", "1051");
            Assert.Equal("10", r.ResponseCode);
            Assert.Equal("Decline By Card Online", r.Verbiage);
        }
    }
}
