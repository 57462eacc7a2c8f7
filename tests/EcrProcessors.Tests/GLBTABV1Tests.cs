/*
 * Sends transactions through GLBTABV1Fixture to the GLBTABV1 processor over TCP or over the SERIAL
 * line the fixture maps to TCP, and checks status codes and verbiage. One test builds the
 * processor's request handler in this process by reflection, so it can send two sales to one
 * instance.
 */
using System;
using Xunit;
using ZenbeVia;

namespace EcrProcessors.Tests
{
    /// <summary>016 GLBTABV1: multi-part replies are read without acknowledgement; void names its original.</summary>
    public class GLBTABV1Tests : IClassFixture<GLBTABV1Fixture>
    {
        readonly GLBTABV1Fixture f;
        public GLBTABV1Tests(GLBTABV1Fixture fixture) { f = fixture; }

        [Fact]
        public void Sale_is_approved_for_the_requested_amount()
        {
            var r = f.Send("00", "2500");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("2500", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
        }

        [Fact]
        public void Refund_is_approved()
        {
            var r = f.Send("10", "400");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("400", r.ApprovedAmount);
        }

        [Fact]
        public void Void_finds_the_original_by_type_and_amount_once()
        {
            // The void finds the 2600 sale by original type 00 and amount and returns its
            // authorization code; the same void again gives 14, and an empty original type is
            // refused with -1.
            var sale = f.Send("00", "2600");
            var v = f.Send("30", "2600", q => q.VoidOrigTransType = "00");
            Assert.Equal("0", v.ResponseCode);
            Assert.Equal(sale.AuthCode, v.AuthCode);
            var again = f.Send("30", "2600", q => q.VoidOrigTransType = "00");
            Assert.Equal("14", again.ResponseCode);
            Assert.Equal("-1", f.Send("30", "2600", q => q.VoidOrigTransType = "").ResponseCode);
        }

        [Fact]
        public void Ping_answers_when_the_terminal_replies_30()
        {
            Assert.Equal("0", f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void Batch_close_reads_the_multi_part_totals()
        {
            // After a sale and a refund the close succeeds; a second close right after finds
            // nothing and gives 15, "Batch Empty".
            f.Send("00", "600");
            f.Send("10", "400");
            Assert.Equal("0", f.Send("51", "").ResponseCode);
            var empty = f.Send("51", "");
            Assert.Equal("15", empty.ResponseCode);
            Assert.Equal("Batch Empty", empty.Verbiage);
        }

        [Fact]
        public void A_serial_read_timeout_is_reported_as_200()
        {
            // TransTO 1000 is shorter than the fixture's 4000 ms terminal input timeout, so over
            // the serial line the test expects the read to give up first and report 200.
            var r = f.Send("00", "1053", q => { q.CompType = "SERIAL"; q.SerialPort = f.SerialLinePort.ToString(); q.TransTO = "1000"; });
            Assert.Equal("200", r.ResponseCode);
            Assert.Equal("The payment terminal is not responding", r.Verbiage);
        }

        [Fact]
        public void A_serial_sale_after_a_tcp_sale_on_the_same_processor_is_framed()
        {
            // The program keeps one RequestProcessing per client token; this one serves a TCP sale, then a SERIAL sale.
            Environment.SetEnvironmentVariable("PAYL_SERIAL_DEVICE", "tcp://127.0.0.1:{0}");
            // The environment variable is set first so this in-process instance maps the COM
            // number to TCP the same way the fixture's processes do.
            var processing = (IDisposable)Activator.CreateInstance(Type.GetType("GLBTABV1.RequestProcessing, GLBTABV1", true), true);
            Func<string, string, ProcessorResponseParam> sale = (compType, port) =>
            {
                var q = new ProcessorRequestParamCrDB { MessageIdentifier = "900", Action = "00", Amount = "1250", TransTO = "15000", CompType = compType, SerialPort = port, CardType = "" };
                var r = new ProcessorResponseParam();
                // ProcessMessage is called by reflection with the serialized request, and its XML
                // string is parsed into a response.
                r.DeSerializeXMLResponse((string)processing.GetType().GetMethod("ProcessMessage").Invoke(processing, new object[] { q.SerializeRequest() }));
                return r;
            };
            using (processing)
            {
                // The same instance serves a TCP sale first, then a SERIAL sale that must still be
                // approved for 1250.
                Assert.Equal("0", sale("127.0.0.1", f.TerminalPort.ToString()).ResponseCode);
                var r = sale("SERIAL", f.SerialLinePort.ToString());
                Assert.Equal("0", r.ResponseCode);
                Assert.Equal("1250", r.ApprovedAmount);
            }
        }

        [Fact]
        public void Input_timeout_at_the_terminal_gives_13()
        {
            // Over TCP, amount 1053 should end in the terminal's input timeout, reported as 13.
            var r = f.Send("00", "1053");
            Assert.Equal("13", r.ResponseCode);
            Assert.Equal("Timed out on User Input", r.Verbiage);
        }

        [Fact]
        public void A_serial_line_that_refuses_the_connection_is_reported_as_200()
        {
            // The SERIAL request names a port from FreePort, which the test treats as having no
            // listener, so the connection is refused and 200 is expected.
            var r = f.Send("00", "1250", q => { q.CompType = "SERIAL"; q.SerialPort = PayLinq.Tests.ProcessorProcess.FreePort().ToString(); });
            Assert.Equal("200", r.ResponseCode);
        }
    }
}
