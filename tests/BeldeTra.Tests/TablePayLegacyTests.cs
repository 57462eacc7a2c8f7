/*
 * Runs legacy request-type-30 traffic through a real platform processor and checks a sale and a
 * batch close. The constructor first points seeded terminal T1 at the class's TerminalFixture and
 * waits until port 15022 accepts a connection. It then opens a TablePayScope and overrides the
 * scope's platform. Dispose acknowledges leftover responses and then restores the scope.
 */
using System;
using Xunit;
using static BeldeTra.Tests.TablePayScope;

namespace BeldeTra.Tests
{
    /// <summary>
    /// Legacy table pay (request type 30) through TablePayMsgProcess to the processor of the TablePay
    /// platform: here the launched IngenicoNUA processor (platform port 15022) and its terminal stand-in.
    /// </summary>
    [Collection("service")]
    public class TablePayLegacyTests : IClassFixture<TerminalFixture>, IDisposable
    {
        readonly ServiceFixture service;
        readonly TablePayScope scope;

        public TablePayLegacyTests(ServiceFixture fixture, TerminalFixture terminal)
        {
            service = fixture;
            // Terminal T1 must reach the fixture's terminal, so its port column is rewritten to
            // the port that fixture listens on.
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
            // The check polls for up to 15000 ms. Each attempt only opens and closes a TCP
            // connection, and a refused connection counts as not ready.
            Assert.True(ServiceFixture.WaitFor(() =>
            {
                try { using (new System.Net.Sockets.TcpClient("127.0.0.1", 15022)) return true; }
                catch (System.Net.Sockets.SocketException) { return false; }
            }, 15000), "the processor launched at the start listens");
            scope = new TablePayScope("PTREE");
            // These two settings are made after the scope constructor has set TablePayPlatform, so
            // its "none" file name is replaced.
            GlobalParams.TablePayPlatform.FileName = "IngenicoNUA";
            GlobalParams.TablePayPlatform.PlatformPort = 15022;
        }

        public void Dispose()
        {
            // Marks every still-unacknowledged response row as acknowledged before the scope is
            // undone.
            DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
            scope?.Dispose();
        }

        static string Trans(string actionType, string extra)
        {
            // The request id is milliseconds modulo one million. For example, Ticks
            // 638400000123456789 / 10000 = 63840000012345, and % 1000000 gives 12345. Ids
            // therefore repeat every 1000 seconds.
            return "<TRANS><REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>" + actionType + "</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>" + (DateTime.Now.Ticks / 10000 % 1000000) + "</REQ_TRANS_ID>" + extra + "</TRANS>";
        }

        [Fact]
        public void LegacySaleGoesToTheTablePayProcessor()
        {
            string sale = service.Send(Trans("00", "<AMOUNT>1500</AMOUNT><TABLE_NO>21</TABLE_NO><CASHIER>11</CASHIER><IP_ADDRESS>127.0.0.1</IP_ADDRESS>"), 20000);
            Assert.True("0" == Tag(sale, "TransRespCode"), sale);
            Assert.Equal("1500", Tag(sale, "ProcessedAmount"));
            // The request row found by the reply's PAYLinqTransId must carry the scope's platform
            // ID as its provider.
            Assert.Equal("TABLEPAYTEST", ServiceFixture.Scalar("SELECT [provider] FROM [tblRequest] WHERE [payl_trans_id]='" + Tag(sale, "PAYLinqTransId") + "'"));
        }

        [Fact]
        public void CloseBatchFromTheTerminalGoesToTheTablePayProcessor()
        {
            string reply = service.Send(Request(1, ""), 20000);
            Assert.True("0" == Tag(reply, "ResponseCode"), reply);

            // with the processor gone the batch cannot be closed
            GlobalParams.TablePayPlatform.PlatformPort = 9;
            // The longer 30000 ms wait leaves time for the failed connection to the processor
            // before ERROR_UNSPECIFIED, sent as its integer text, comes back.
            Assert.Equal(((int)ca.renvolia.TablePay.ResultCodes.ERROR_UNSPECIFIED).ToString(), Tag(service.Send(Request(1, ""), 30000), "ResponseCode"));
        }
    }
}
