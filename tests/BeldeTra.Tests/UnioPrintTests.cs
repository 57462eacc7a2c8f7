/*
 * Sends print messages through the running service and checks what the terminal listener in this
 * process receives. The constructor adds two tblTerminal rows: UNIO1 points at the listener's
 * loopback port and UNIO2 has no address. Dispose deletes both rows and closes the listener. Print
 * builds the message text, and each test sends it, polls the listener's Notices, then inspects the
 * single XML notice or the refusal text.
 */
using System;
using System.Linq;
using BeldeTra;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>The UNIO add-in on the POS port: a Print goes to the terminal's ethernet_ip:port_number.</summary>
    [Collection("service")]
    public class UnioPrintTests : IDisposable
    {
        readonly ServiceFixture service;
        // The UNIO terminal stand-in, in this process; it keeps every message it receives.
        readonly UnioTerminal.Terminal terminal = new UnioTerminal.Terminal(0, "127.0.0.1", 1, false);

        /// <summary>
        /// xUnit builds a new instance for each test, so these inserts and the delete in Dispose
        /// run around every test. The empty ethernet_ip and port 0 of UNIO2 are what the "not
        /// configured" case depends on.
        /// </summary>
        public UnioPrintTests(ServiceFixture fixture)
        {
            service = fixture;
            DBServer.ExecuteNonQuery("INSERT INTO tblTerminal (terminal_id, locationId, ethernet_ip, port_number, comm_type, term_status, isDeleted, createdOn) VALUES ('UNIO1', '1', '127.0.0.1', " + terminal.Port + ", 'ETHERNET', 'ON', 0, GETDATE())");
            DBServer.ExecuteNonQuery("INSERT INTO tblTerminal (terminal_id, locationId, ethernet_ip, port_number, comm_type, term_status, isDeleted, createdOn) VALUES ('UNIO2', '1', '', 0, 'ETHERNET', 'ON', 0, GETDATE())");
        }

        public void Dispose()
        {
            DBServer.ExecuteNonQuery("DELETE FROM [tblTerminal] WHERE [terminal_id] IN ('UNIO1', 'UNIO2')");
            terminal.Dispose();
        }

        /// <summary>
        /// Builds an ACTION 30 message with two paragraphs: the first carries FORMAT 4 and the
        /// given text, the second always reads "Thank you". The ids and text are joined into the
        /// XML as they are, with no escaping.
        /// </summary>
        static string Print(string terminalId, string registerId, string text)
        {
            return "<UNIO><ACTION>30</ACTION><REGISTERID>" + registerId + "</REGISTERID><TERMINALID>" + terminalId + "</TERMINALID>" +
                   "<PRINT><TITLE>Receipt</TITLE><MESSAGE><PARA><FORMAT>4</FORMAT><TEXT>" + text + "</TEXT></PARA><PARA><TEXT>Thank you</TEXT></PARA></MESSAGE></PRINT></UNIO>";
        }

        [Fact]
        public void PrintIsForwardedToTheTerminal()
        {
            Assert.Equal(string.Empty, service.Send(Print("UNIO1", "1", "Table 12 total 45.60"), 500));
            // Polls under a lock on the list until at least one notice is there. Single on the
            // next line then also fails the test if more than one arrived.
            Assert.True(ServiceFixture.WaitFor(() => { lock (terminal.Notices) return terminal.Notices.Count > 0; }), "the terminal received the print");
            var printed = terminal.Notices.Single();
            Assert.Equal("30", (string)printed.Element("ACTION"));
            Assert.Equal("UNIO1", (string)printed.Element("TERMINALID"));
            Assert.Equal(new[] { "Table 12 total 45.60", "Thank you" }, printed.Descendants("TEXT").Select(t => t.Value).ToArray());
        }

        [Fact]
        public void AFormattedMessageIsForwardedWithItsParagraphsOnly()
        {
            // Puts a FORMAT element directly under MESSAGE, ahead of its paragraphs. The asserts
            // expect it to arrive as "4" with exactly two PARA children.
            string print = Print("UNIO1", "1", "Table 12 total 45.60").Replace("<MESSAGE>", "<MESSAGE><FORMAT>4</FORMAT>");
            Assert.Equal(string.Empty, service.Send(print, 500));
            Assert.True(ServiceFixture.WaitFor(() => { lock (terminal.Notices) return terminal.Notices.Count > 0; }), "the terminal received the print");
            var message = terminal.Notices.Single().Descendants("MESSAGE").Single();
            Assert.Equal("4", (string)message.Element("FORMAT"));
            Assert.Equal(2, message.Elements("PARA").Count());
        }

        [Fact]
        public void PrintIsRefusedWithoutIdsOrAConfiguredTerminal()
        {
            // An empty register id is refused by text, as is UNIO2, whose row has no address, and
            // NOPE, which has no row at all.
            Assert.Contains("Register and Terminal ID required", service.Send(Print("UNIO1", "", "x")));
            Assert.Contains("Terminal not configured", service.Send(Print("UNIO2", "1", "x")));
            Assert.Contains("Terminal ID NOPE not found", service.Send(Print("NOPE", "1", "x")));
            // None of the three refusals may reach the listener.
            Assert.Empty(terminal.Notices);
        }

        [Fact]
        public void TransactionFlagsNoneLoadBackAsNone()
        {
            // Round-trips the None flag value through the XML property into a fresh object, so
            // loading must give None back.
            var sent = new ca.renvolia.UNIO.UNIOMessage.TransactionDetail { ConfigurationFlags = ca.renvolia.UNIO.UNIOMessage.TransactionDetail.TablePayConfigurationFlags.None };
            var loaded = new ca.renvolia.UNIO.UNIOMessage.TransactionDetail { XML = sent.XML };
            Assert.Equal(ca.renvolia.UNIO.UNIOMessage.TransactionDetail.TablePayConfigurationFlags.None, loaded.ConfigurationFlags);
        }
    }
}
