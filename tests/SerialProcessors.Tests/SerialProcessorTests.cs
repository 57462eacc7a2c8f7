/*
 * Runs each xUnit theory against both serial processors, keys "009" and "019", through the shared
 * fixture. The fixture sends a 1250-cent sale on COM1 unless the lambda changes fields, and the
 * tests check fields of the returned RespInfo. The job cases check approved sale, refund, void and
 * ping replies. The protocol cases pick amounts the terminal answers in set ways to reach the
 * decline, error, timeout and LRC paths, and use bad fields to reach the processors' own checks.
 * The fixture and its terminal are shared by the whole collection, so any change made to the
 * terminal must be undone.
 */
using System;
using Xunit;
using ZenbeVia;

namespace SerialProcessors.Tests
{
    /// <summary>
    /// Processors 009 MirenoCrDb and 019 GlobalV1, each started as the service starts it, against
    /// the SoftPay terminal stand-in on a pty pair (stubs/softpayterminal: 10022 65613 is a debit
    /// card, amounts ending in 51 cents decline, in 98 cents answer after 3 s, above 999999 cents
    /// give error 106).
    /// </summary>
    [Collection("serial")]
    public class SerialProcessorTests
    {
        readonly SerialFixture _fx;

        public SerialProcessorTests(SerialFixture fx)
        {
            _fx = fx;
        }

        /// <summary>
        /// Reads one tag of a reply through MsgTool, passing "" as the last argument.
        /// </summary>
        static string T(string reply, string tag)
        {
            return MsgTool.GetXMLTagValue(reply, tag, "");
        }

        // ---- Jobs ----

        [Theory, InlineData("009"), InlineData("019")]
        public void Sale_is_approved_for_the_requested_amount(string p)
        {
            string reply = _fx.Send(p);
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("1250", T(reply, "ProcessAmt"));
            Assert.Matches("^[0-9]{6}$", T(reply, "ProviderTransID"));
            Assert.Equal("DEBIT", T(reply, "CardCode"));
            // Only the last four digits are shown; the rest are masked with twelve asterisks.
            Assert.Equal("************7890", T(reply, "CardNo"));
            Assert.Matches("^[0-9]{6}$", T(reply, "InvoiceNo"));
        }

        [Theory, InlineData("009", "False"), InlineData("019", "True")]
        public void Refund_is_approved_on_a_credit_card(string p, string signature)
        {
            string reply = _fx.Send(p, r => { r.Action = "10"; r.Amount = "800"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("800", T(reply, "ProcessAmt"));
            Assert.Equal("VISA", T(reply, "CardCode"));
            // 019 reads the entry mode (swiped) and asks for a signature on credit; 009 does not.
            Assert.Equal(signature, T(reply, "SignatureReq"));
        }

        [Theory, InlineData("009"), InlineData("019")]
        public void Void_is_approved_for_the_requested_amount(string p)
        {
            // A void is sent with a negative amount, yet the reply reports the positive 2000.
            string reply = _fx.Send(p, r => { r.Action = "30"; r.Amount = "-2000"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("2000", T(reply, "ProcessAmt"));
        }

        [Theory, InlineData("009"), InlineData("019")]
        public void Ping_reaches_the_terminal(string p)
        {
            // Action 29 is a ping; only the response code is checked.
            Assert.Equal("0", T(_fx.Send(p, r => r.Action = "29"), "ResponseCode"));
        }

        // ---- Protocol rules ----

        [Theory, InlineData("009"), InlineData("019")]
        public void A_return_code_is_a_decline(string p)
        {
            // 1251 ends in 51 cents, which the terminal declines. The decline gives code 18, puts
            // the terminal's return code in the verbiage and leaves the transaction ID empty.
            string reply = _fx.Send(p, r => r.Amount = "1251");
            Assert.Equal("18", T(reply, "ResponseCode"));
            Assert.Equal("Transaction decline. Return code: 05", T(reply, "Verbiage"));
            Assert.Equal("", T(reply, "ProviderTransID"));
        }

        [Theory, InlineData("009", "Unknown error code 106"), InlineData("019", "Amount exceeded in test environment")]
        public void A_terminal_error_code_becomes_the_response_code(string p, string verbiage)
        {
            // 1000000 cents is above 999999, so the terminal answers error 106, which becomes the
            // response code. The two processors word the verbiage differently.
            string reply = _fx.Send(p, r => r.Amount = "1000000");
            Assert.Equal("106", T(reply, "ResponseCode"));
            Assert.Equal(verbiage, T(reply, "Verbiage"));
        }

        [Theory, InlineData("009"), InlineData("019")]
        public void No_reply_within_TransTO_is_a_timeout(string p)
        {
            // 1298 ends in 98, which the terminal answers after 3 s. TransTO allows only 1000 ms,
            // so the processor gives up first and reports -1.
            string reply = _fx.Send(p, r => { r.Amount = "1298"; r.TransTO = "1000"; });
            Assert.Equal("-1", T(reply, "ResponseCode"));
            Assert.Contains("Timeout waiting for response", T(reply, "Verbiage"));
        }

        /// <summary>
        /// A terminal whose LRC also covers STX: its reply is NAKed, and sent again with the same LRC.
        /// 019 takes the repeated frame unless the terminal version turns that off; 009 never does.
        /// </summary>
        [Theory, InlineData("019", "Vx570-S14", "0"), InlineData("019", "Vx570-S12", "-1"), InlineData("009", "", "-1")]
        public void A_repeated_frame_with_the_terminal_LRC_is_taken_by_version(string p, string version, string code)
        {
            // Set on the terminal shared by every test in the collection. The finally block must
            // clear it even when an assertion fails, or later tests would get replies with the
            // altered LRC.
            _fx.Terminal.LrcCoversStx = true;
            try
            {
                // A short TransTO keeps the -1 cases from waiting the default 5000 ms.
                string reply = _fx.Send(p, r => { r.Version = version; r.TransTO = "1500"; });
                Assert.Equal(code, T(reply, "ResponseCode"));
            }
            finally
            {
                _fx.Terminal.LrcCoversStx = false;
            }
        }

        /// <summary>
        /// Each row changes one field to hit a check. Action 05 is unsupported on 009, "12.50" is
        /// not a whole number for 019, and port "x" cannot be parsed on 009. COM7 on 019 maps to a
        /// port ending in 7 where nothing listens, so the connection is refused.
        /// </summary>
        [Theory]
        [InlineData("009", "05", "1250", "1", "-1", "Unsupported functionality: 05")]
        [InlineData("019", "00", "12.50", "1", "-1", "Input string was not in a correct format.")]
        [InlineData("009", "00", "1250", "x", "104", "Input string was not in a correct format.")]
        [InlineData("019", "00", "1250", "7", "11", "Connection refused")]
        public void Requests_the_code_checks_are_refused(string p, string action, string amount, string port, string code, string verbiage)
        {
            string reply = _fx.Send(p, r => { r.Action = action; r.Amount = amount; r.SerialPort = port; });
            Assert.Equal(code, T(reply, "ResponseCode"));
            Assert.Equal(verbiage, T(reply, "Verbiage"));
        }
    }
}
