/*
 * Sends pay-at-table requests as XML or JSON over the service fixture and checks the reply tags,
 * the RestaurantPos check balances and log, and rows in the database. Most tests open a
 * TablePayScope with the "PTREE" interface, so each request reaches a fresh POS whose checks the
 * test can inspect directly. A few tests instead call service code in process, in one case through
 * reflection. The tests change GlobalParams and share seeded data, so they rely on the "service"
 * collection to keep them from overlapping with one another.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using ca.renvolia.TablePay;
using ZenbeVia;
using Xunit;
using static BeldeTra.Tests.TablePayScope;

namespace BeldeTra.Tests
{
    /// <summary>
    /// TablePay requests on the POS port (as a pay-at-table terminal sends them), through
    /// TablePayProcessor and POSProcessor to the restaurant POS stand-in on its standard IP
    /// interface ("PTREE"). Seeded terminal T1 is 127.0.0.1.
    /// </summary>
    [Collection("service")]
    public class TablePayTests
    {
        readonly ServiceFixture service;

        public TablePayTests(ServiceFixture fixture)
        {
            service = fixture;
        }

        /// <summary>One request on the POS port; the reply may take a while when the POS is slow.</summary>
        string Ask(string message, int quietMs = 8000) => service.Send(message, quietMs);

        /// <summary>
        /// Builds the payment body that payment-posting requests carry. The approved amount
        /// includes the tip, so Payment(2000, 300, "P3001") yields ApprovedAmount "2300" and Tip
        /// "300". The auth code doubles as the processor transaction id.
        /// </summary>
        internal static string Payment(int cents, int tip = 0, string auth = "A1")
        {
            ProcessorResponseParam p = new ProcessorResponseParam { ApprovedAmount = (cents + tip).ToString(), Tip = tip.ToString(), AuthCode = auth, CardType = "VISA", CardTypePT = "VISA", CardNumber = "************4242", ResponseCode = "0", TransId = auth };
            // The serialized processor response is wrapped in a PaymentResponse element, and
            // callers append that element to a request's fields.
            return "<PaymentResponse>" + p.SerializeResponse() + "</PaymentResponse>";
        }

        [Fact]
        public void QueriesListTheOpenChecksOfAServerTableOrCheck()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Asking by server 11 and table 21 lists both open checks on that table, 3001 and
                // 3002.
                string table = Ask(Request(20, "<Server>11</Server><Table>21</Table>"));
                Assert.Equal("0", Tag(table, "ResponseCode"));
                Assert.Contains("<Number>3001</Number>", table);
                Assert.Contains("<Number>3002</Number>", table);

                // Asking by check 3004 returns only that check, whose amount is 6000 cents, and
                // never the table-21 checks.
                string byCheck = Ask(Request(5, "<Server>12</Server><Check>3004</Check>"));
                Assert.Contains("<Amount>6000</Amount>", byCheck);
                Assert.DoesNotContain("3001", byCheck);

                // tables of a server: the locked check 3003 is not offered
                string tables = Ask(Request(8, "<Server>11</Server>"));
                Assert.Contains("<Number>21</Number>", tables);
                Assert.DoesNotContain("3003", tables);

                // An unknown check number is answered with code "10" rather than being dropped.
                Assert.Equal("10", Tag(Ask(Request(20, "<Server>11</Server><Check>9999</Check>")), "ResponseCode"));
                // Server 77 has no data in the seed, and the reply carries code "30".
                Assert.Equal("30", Tag(Ask(Request(6, "<Server>77</Server>")), "ResponseCode"));

                // a quick-service table "*QS-<check>" (as the service itself names them) asks for that check alone
                string quick = Ask(Request(20, "<Server>11</Server><Table>*QS-3002</Table>"));
                Assert.Contains("<Number>3002</Number>", quick);
                Assert.DoesNotContain("<Number>3001</Number>", quick);
            }
        }

        [Fact]
        public void SplitChecksAreQueuedLockedToTheTerminalAndSettledInTurn()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Check 3004 is 6000 cents, so two splits produce a first payment request of 6000
                // / 2 = 3000.
                string split = Ask(Request(15, "<Server>12</Server><Table>23</Table><Check>3004</Check><NumberOfSplits>2</NumberOfSplits>"));
                Assert.Equal("0", Tag(split, "ResponseCode"));
                Assert.Contains("3000", Tag(split, "PaymentRequest"));

                // the split being settled on T1 is in use for any other terminal
                TablePayResponse other = TablePayProcessor.ProcessRequest(new TablePayRequest { RequestType = RequestTypes.TRANSACTION_BEGIN, Server = "12", Table = "23", Check = "3004", TerminalIPAddress = "10.0.0.9" });
                Assert.Equal(ResultCodes.ERROR_CHECKLOCKED, other.responseCode);
                Assert.Equal("Check In Use on Terminal T1", other.responseText);

                // first half paid: the next split is begun at once
                string first = Ask(Request(90, "<Server>12</Server><Table>23</Table><Check>3004</Check>" + Payment(3000, 0, "S1")), 8000);
                Assert.Equal(((int)ResultCodes.SUCCESS_CHECKSPLIT).ToString(), Tag(first, "ResponseCode"));
                Assert.Equal(3000, scope.Pos.Checks.Single(c => c.Number == "3004").Balance);

                // The second 3000 clears the balance, so the POS closes the check.
                string second = Ask(Request(90, "<Server>12</Server><Table>23</Table><Check>3004</Check>" + Payment(3000, 0, "S2")), 8000);
                Assert.Equal("0", Tag(second, "ResponseCode"));
                Assert.True(scope.Pos.Checks.Single(c => c.Number == "3004").Closed, "the check is paid in full and closed");
                // Once closed, the check is answered with the same "10" as an unknown check.
                Assert.Equal("10", Tag(Ask(Request(5, "<Server>12</Server><Check>3004</Check>")), "ResponseCode"));
            }
        }

        [Fact]
        public void BeginRefusesUnknownAndLockedChecksAndCancelReleasesTheCheck()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                string unknown = Ask(Request(10, "<Server>11</Server><Check>9999</Check>"));
                Assert.Equal("10", Tag(unknown, "ResponseCode"));
                // 3003 is open at another station of the POS
                Assert.Equal("13", Tag(Ask(Request(20, "<Server>11</Server><Check>3003</Check>")), "ResponseCode"));

                string begin = Ask(Request(10, "<Server>12</Server><Table>23</Table><Check>3004</Check>"));
                Assert.Equal("0", Tag(begin, "ResponseCode"));
                Assert.Contains("6000", Tag(begin, "PaymentRequest"));
                // The transaction id nested inside PaymentRequest must match exactly one stored
                // request row, which shows that the begin was recorded.
                Assert.Equal(1, ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblRequest] WHERE [payl_trans_id]='" + Tag(Tag(begin, "PaymentRequest"), "RenvoliaTransactionId") + "'"));

                // Request type 11 cancels, and the POS writes its log line only later, hence
                // WaitFor below.
                Assert.Equal("0", Tag(Ask(Request(11, "<Server>12</Server><Check>3004</Check>")), "ResponseCode"));
                // The expected log text has empty server and table fields, with single spaces
                // kept. On failure the whole POS log is printed.
                Assert.True(ServiceFixture.WaitFor(() => scope.Pos.Log.Contains("stdip CheckCancel server  table  check 3004")), string.Join("\n", scope.Pos.Log));
            }
        }

        [Fact]
        public void BeginOnARefundCheckAsksTheTerminalForARefund()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // A negative amount of -1500 makes this check owe money back to the guest.
                scope.Pos.Checks.Add(new RestaurantPosStandIn.RestaurantPos.Check { Number = "3005", Server = "12", Table = "24", Label = "Patio 24", Amount = -1500 });
                string begin = Ask(Request(10, "<Server>12</Server><Table>24</Table><Check>3005</Check>"));
                Assert.Equal("0", Tag(begin, "ResponseCode"));
                // For this negative check, the Action inside the nested PaymentRequest is "10".
                Assert.Equal("10", Tag(Tag(begin, "PaymentRequest"), "Action"));
                Assert.Equal("0", Tag(Ask(Request(11, "<Server>12</Server><Check>3005</Check>")), "ResponseCode"));
            }
        }

        [Fact]
        public void PostedPaymentsGiveReceiptsHistoryAndCanBeRepostedToThePos()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Request type 91 posts 500 cents. Check 3002 then has 1800 left, which shows the
                // POS applied the payment.
                string simple = Ask(Request(91, "<Server>11</Server><Table>21</Table><Check>3002</Check>" + Payment(500, 0, "SIMPLE1")), 8000);
                Assert.Equal("0", Tag(simple, "ResponseCode"));
                Assert.Equal(1800, scope.Pos.Checks.Single(c => c.Number == "3002").Balance);
                // The auth code SIMPLE1 was sent as the processor transaction id, which lets the
                // stored response be found.
                string transId = (string)ServiceFixture.Scalar("SELECT TOP 1 [payl_trans_id] FROM [tblResponse] WHERE [provider_trans_id]='SIMPLE1'");
                Assert.NotNull(transId);

                string posReceipt = Ask(Request(30, "<Server>11</Server><Table>21</Table><Check>3002</Check>"));
                // The POS receipt shows the balance in currency units: 1800 cents prints as 18.00.
                Assert.Contains("CHECK 3002 TABLE 21 SERVER 11 BALANCE 18.00", posReceipt);

                // Request type 31 takes the stored transaction id in its Check field, not a check
                // number.
                string receipt = Ask(Request(31, "<Check>" + transId + "</Check>"));
                Assert.Equal("0", Tag(receipt, "ResponseCode"));
                Assert.NotNull(Tag(receipt, "Receipts"));
                Assert.Contains("cannot be found", Ask(Request(31, "<Check>NOSUCHID</Check>")));

                // the stored transaction is posted to the POS again
                string repost = Ask("<TRANSACTIONUTILITYREQUEST><ACTIONTYPE>POSTTRANSTOPOS</ACTIONTYPE><RENVOLIATRANSID>" + transId + "</RENVOLIATRANSID></TRANSACTIONUTILITYREQUEST>", 8000);
                Assert.Equal("True", Tag(repost, "SUCCESS"));
                // Reposting applies the same 500 again, so 1800 becomes 1300.
                Assert.Equal(1300, scope.Pos.Checks.Single(c => c.Number == "3002").Balance);

                // an unknown transaction is answered, not dropped
                string unknown = Ask("<TRANSACTIONUTILITYREQUEST><ACTIONTYPE>POSTTRANSTOPOS</ACTIONTYPE><RENVOLIATRANSID>NOSUCHID</RENVOLIATRANSID></TRANSACTIONUTILITYREQUEST>", 8000);
                Assert.Equal("Transaction not found", Tag(unknown, "RESPONSEMESSAGE"));
                // A missing transaction gets a reply with a message but no SUCCESS element.
                Assert.Null(Tag(unknown, "SUCCESS"));
            }
        }

        [Fact]
        public void TransactionHistoryListsTheApprovedSalesOfTheServerAtTheRegister()
        {
            // The test uses its own TerminalFixture, and T1 is pointed at it for the card sales
            // driven below.
            using (TerminalFixture terminal = new TerminalFixture())
            {
                DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
                Driven first = Driver.CreditDebit("00", "<AMOUNT>1410</AMOUNT><CASHIER>11</CASHIER>");
                Driven second = Driver.CreditDebit("00", "<AMOUNT>1420</AMOUNT><CASHIER>11</CASHIER>");
                // Acknowledges the two new responses so that nothing remains pending after the
                // test.
                DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
                Assert.Equal("0", second.Tag("TransRespCode"));

                string history = Ask(Request(40, "<Server>11</Server>"));
                Assert.Equal("0", Tag(history, "ResponseCode"));
                Assert.Contains(first.Request.payl_trans_id, history);
                Assert.Contains(second.Request.payl_trans_id, history);
                // The total must start with a digit from 2 to 9, covering at least the two sales
                // just made.
                Assert.Matches("<TOTALTRANSACTIONS>[2-9]", history);
                Assert.DoesNotContain("TD=\"0\"", history);
            }
        }

        [Fact]
        public void SuspendedPaymentsQueueClearingAndSurveysAreKept()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Request type 99 stores a suspended payment of 700 cents instead of posting it to
                // the POS. The row below checks table, check, auth code and amount, with the
                // amount stored as text.
                Assert.Equal("0", Tag(Ask(Request(99, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + Payment(700, 0, "SUSP1"))), "ResponseCode"));
                Assert.Equal(1, ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblSuspendedPayment] WHERE [table]='21' AND [check]='3001' AND [authCode]='SUSP1' AND [amount]='700'"));

                Assert.Equal("0", Tag(Ask(Request(50, "<Table>21</Table>")), "ResponseCode"));

                // The survey is sent as JSON with only a 500 ms wait, and its reply is not
                // checked. The survey row is polled for instead.
                Ask("{\"RequestType\":95,\"SurveyResult\":{\"Server\":\"11\",\"Table\":\"21\",\"Check\":\"3001\",\"Amount\":4250,\"CategoryRating_1\":5,\"CategoryRating_2\":4,\"CategoryRating_3\":3,\"CategoryRating_4\":2}}", 500);
                // Equals compares the boxed count with the int 1, so a different numeric type from
                // Scalar would fail.
                Assert.True(ServiceFixture.WaitFor(() => Equals(ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblSurveyResults] WHERE [check]='3001' AND [categoryRating_2]=4"), 1)));
            }
        }

        [Fact]
        public void AnUnknownTerminalIsAddedOnlyWithALicenceLeft()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                string reply = Ask(Request(20, "<Server>11</Server><Table>21</Table>").Replace("127.0.0.1", "10.7.7.7"));
                Assert.Equal(((int)ResultCodes.ERROR_TERMINALNOTCONFIGURED).ToString(), Tag(reply, "ResponseCode"));
                Assert.Contains("Insufficient licenses remaining", reply);
                // The licence count was fetched from the web service before the request was
                // refused.
                Assert.Contains(service.WebService.Log, l => l.StartsWith("GetClientLocationTerminalLicensesRemaining"));
                Assert.Equal(0, ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblTerminal] WHERE [ethernet_ip]='10.7.7.7'"));
            }
        }

        [Fact]
        public void WithoutThePosConnectionTheSummaryIsPushedToTheTerminalPullPort()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Port 0 lets the OS pick a free loopback port, which is then published as the
                // pull port.
                TcpListener terminal = new TcpListener(IPAddress.Loopback, 0);
                terminal.Start();
                try
                {
                    TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                    setup.PullPort = ((IPEndPoint)terminal.LocalEndpoint).Port;
                    GlobalParams.TABLEPAYSetup = setup;
                    TCPClientReq client = new TCPClientReq();
                    // ProcessRequest_TablePay is non-public, so it is invoked by reflection with a
                    // request parsed from the same XML the POS port would receive.
                    typeof(TCPClientReq).GetMethod("ProcessRequest_TablePay", BindingFlags.Instance | BindingFlags.NonPublic)
                        .Invoke(client, new object[] { new TablePayRequest(Request(20, "<Server>11</Server><Table>21</Table>")) });
                    // AcceptTcpClient blocks until the service opens its push connection to the
                    // pull port.
                    using (TcpClient pushed = terminal.AcceptTcpClient())
                    {
                        pushed.ReceiveTimeout = 3000;
                        byte[] buffer = new byte[65536];
                        // A single Receive of up to 65536 bytes, with a 3000 ms timeout, takes
                        // whatever arrives in the first read.
                        string summary = Encoding.UTF8.GetString(buffer, 0, pushed.Client.Receive(buffer));
                        Assert.Contains("<Number>3001</Number>", summary);
                        Assert.Contains("<TerminalIp>127.0.0.1</TerminalIp>", summary);
                    }
                }
                finally
                {
                    // Stopping the listener in finally frees the port even when an assertion above
                    // fails.
                    terminal.Stop();
                }
            }
        }

        [Fact]
        public void LegacyTablePayWithoutATablePayPlatformIsAnsweredPlatformNotFound()
        {
            // Outside any TablePayScope the provider is empty, which is the precondition for this
            // test.
            Assert.Equal(string.Empty, GlobalParams.TABLEPAYSetup.Provider);
            foreach (string action in new[] { "60", "22" })
            {
                string reply = Ask("<TRANS><REQUEST_TYPE>30</REQUEST_TYPE><ACTION_TYPE>" + action + "</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>" + action + "</REQ_TRANS_ID></TRANS>");
                // Both action types get TransRespCode "6". Each request id equals its action text.
                Assert.Equal("6", Tag(reply, "TransRespCode"));
            }
        }

        [Fact]
        public void PaymentsArePostedToThePosAndTheBalanceFollows()
        {
            using (TablePayScope scope = new TablePayScope("PTREE"))
            {
                // Approved 2300 includes a 300 tip, yet the balance assertion below reflects only
                // the 2000 payment.
                string post = Ask(Request(90, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + Payment(2000, 300, "P3001")), 8000);
                Assert.True("0" == Tag(post, "ResponseCode"), post + string.Join("\n", scope.Pos.Log));
                Assert.Equal(2250, scope.Pos.Checks.Single(c => c.Number == "3001").Balance);
                Assert.Contains("<Amount>2250</Amount>", Ask(Request(5, "<Server>11</Server><Check>3001</Check>")));
                // The payment is stored asynchronously with the check number as req_trans_id, so
                // the count is polled until it exceeds zero.
                Assert.True(ServiceFixture.WaitFor(() => ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblResponse] WHERE [req_trans_id]='3001'") is int n && n > 0), "the payment is recorded");

                // the terminal's transaction complete posts the same way
                Assert.Equal("0", Tag(Ask(Request(12, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + Payment(250, 0, "P3001C"))), "ResponseCode"));
                Assert.Equal(2000, scope.Pos.Checks.Single(c => c.Number == "3001").Balance);

                // more than the balance: the POS refuses it
                string over = Ask(Request(90, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + Payment(9000, 0, "P3001B")), 8000);
                Assert.NotEqual("0", Tag(over, "ResponseCode"));
                Assert.Equal(2000, scope.Pos.Checks.Single(c => c.Number == "3001").Balance);
            }
        }
    }
}
