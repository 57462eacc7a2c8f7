using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using BeldeTra;
using ca.renvolia.SynoRex;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>The NUA WebSocket terminal stand-in that the seeded terminal T1 points at (port moved to a free one).</summary>
    public sealed class TerminalFixture : IDisposable
    {
        public readonly StandInProcess Terminal = new StandInProcess("wsterminal", port => port.ToString());

        public void Dispose()
        {
            Terminal.Dispose();
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=47310 WHERE [terminal_id]='T1'");   // as seeded
        }
    }

    /// <summary>Credit/debit jobs behind the DBCR check, through the launched IngenicoNUA processor and its terminal.</summary>
    [Collection("service")]
    public class CreditDebitTests : IClassFixture<TerminalFixture>, IDisposable
    {
        readonly ServiceFixture service;
        readonly TerminalFixture terminal;

        public CreditDebitTests(ServiceFixture fixture, TerminalFixture terminal)
        {
            service = fixture;
            this.terminal = terminal;
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
        }

        /// <summary>What a test leaves unacknowledged would block the POS requests of the next.</summary>
        public void Dispose()
        {
            DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
        }

        static object Column(string column, string table, string paylTransId)
        {
            return ServiceFixture.Scalar("SELECT [" + column + "] FROM [" + table + "] WHERE [payl_trans_id]='" + paylTransId + "'");
        }

        [Fact]
        public void SaleIsApprovedWithReceiptsAndRecords()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>1234</AMOUNT><CASHIER>7</CASHIER>");
            Assert.Equal("0", sale.Tag("TransRespCode"));
            Assert.Equal("1234", sale.Tag("ProcessedAmount"));
            Assert.Contains("CREDIT CARD PURCHASE", sale.Response.recpt_customer);
            Assert.Contains("Customer Copy", sale.Response.recpt_customer);
            Assert.Contains("12.34", sale.Response.recpt_merchant);
            Assert.DoesNotContain("Customer Copy", sale.Response.recpt_merchant);
            string id = sale.Request.payl_trans_id;
            Assert.Equal("0", Column("resp_code", "tblResponse", id));
            Assert.Equal(0, Convert.ToInt32(Column("acked", "tblResponse", id)));
            Assert.Equal(1234, Convert.ToInt32(Column("amount", "tblRequest", id)));
            Assert.Equal(2, Convert.ToInt32(ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblReceipt] WHERE [payl_trans_id]='" + id + "'")));
            Assert.Null(Column("resp_code", "tblResponseFail", id));
        }

        [Fact]
        public void ReceiptWithTipLinesKeepsThemWhenTheSaleCarriesADonation()
        {
            DBServer.ExecuteNonQuery("UPDATE [tblServicesExt] SET [s_value]='True' WHERE [s_name]='PT_PRINTTIPLINE'");
            try
            {
                Driven sale = Driver.CreditDebit("00", "<AMOUNT>2000</AMOUNT>");
                sale.Response.donation = "100";   // as a processor reports a donation taken on the terminal
                string receipt = sale.CrDb.BuildReceiptByTemplate(new ClientSettings.CRDBParam(), BeldeTra.Properties.Resources.RECEIPTS_CRDB_MERCHANT_ECR, false);
                Assert.Contains("Donation:", receipt);
                Assert.Contains("Tip Amt:", receipt);   // the blank tip line, and the total line below it
                Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(receipt, "Total:").Count);
            }
            finally
            {
                DBServer.ExecuteNonQuery("UPDATE [tblServicesExt] SET [s_value]='False' WHERE [s_name]='PT_PRINTTIPLINE'");
            }
        }

        [Fact]
        public void RefundOfASaleIsApprovedForItsOwnAmount()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>2000</AMOUNT>");
            Driven refund = Driver.CreditDebit("10", "<AMOUNT>500</AMOUNT><TRANS_ID_TO_VOID>" + sale.Request.payl_trans_id + "</TRANS_ID_TO_VOID>");
            Assert.Equal("0", refund.Tag("TransRespCode"));
            Assert.Equal("500", refund.Tag("ProcessedAmount"));
            Assert.Contains("5.00", refund.Response.recpt_customer);
        }

        [Fact]
        public void VoidCancelsTheOriginalAndASecondVoidIsNotSentAgain()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>3000</AMOUNT>");
            string id = sale.Request.payl_trans_id;
            Driven voided = Driver.CreditDebit("30", "<TRANS_ID_TO_VOID>" + id + "</TRANS_ID_TO_VOID>");
            Assert.Equal("0", voided.Tag("TransRespCode"));
            Assert.Equal("3000", voided.Tag("ProcessedAmount"));
            Assert.Equal(2, Convert.ToInt32(Column("acked", "tblResponse", id)));   // Voided

            Driven again = Driver.CreditDebit("30", "<TRANS_ID_TO_VOID>" + id + "</TRANS_ID_TO_VOID>");
            Assert.Equal("0", again.Tag("TransRespCode"));
            Assert.Null(again.CrDb.Request);   // answered from the record, nothing sent to the processor
        }

        [Fact]
        public void CashSalesWithoutAnAuthCodeEachGetTheirOwnCode()
        {
            Func<string> cashSale = () =>
            {
                TCPClientReq client = new TCPClientReq();
                Driver.Call(client, "InitDBLog");
                // the processor's reply to a cash sale, with no auth code in it
                string reply = new ZenbeVia.ProcessorResponseParam { ApprovedAmount = "500", CardType = "CASH", ResponseCode = "0" }.SerializeResponse();
                typeof(CrDbMsgProcess).GetMethod("ParseResponse", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(new CrDbMsgProcess(client.m_Request, client.m_Response), new object[] { reply, null });
                return client.m_Response[0].provider_trans_id;
            };
            string first = cashSale();
            Assert.Matches("^[A-Z0-9+/]{6}$", first);
            Assert.NotEqual(first, cashSale());
        }

        [Fact]
        public void LookupByPosInfoReturnsTheRequestedPosTransaction()
        {
            string id = "LK" + DateTime.Now.Ticks;
            // two unacknowledged answers of one register; the other is newer
            DBServer.ExecuteNonQuery("INSERT INTO [tblResponse] ([payl_trans_id], [location], [register], [req_trans_id], [acked], [resp_code], [card_no], [card_type], [processed_amt], [payl_trn_time]) VALUES ('" + id + "A', '1', 'LK', '5001', 0, '0', '4111', 'VISA', '700', DATEADD(minute, -2, GETDATE()))");
            DBServer.ExecuteNonQuery("INSERT INTO [tblResponse] ([payl_trans_id], [location], [register], [req_trans_id], [acked], [resp_code], [card_no], [card_type], [processed_amt], [payl_trn_time]) VALUES ('" + id + "B', '1', 'LK', '5002', 0, '0', '5454', 'VISA', '900', DATEADD(minute, -1, GETDATE()))");
            try
            {
                TCPClientReq client = new TCPClientReq();
                Driver.Call(client, "InitDBLog");
                new CrDbMsgProcess(client.m_Request, client.m_Response).GetCrDbTransByPOSInfo("1", "LK", "5001", "700");
                Assert.Equal("0", client.m_Response[0].resp_code);
                Assert.Equal("4111", client.m_Response[0].card_no);
                Assert.Equal("700", client.m_Response[0].processed_amt);
            }
            finally
            {
                DBServer.ExecuteNonQuery("DELETE FROM [tblResponse] WHERE [payl_trans_id] IN ('" + id + "A', '" + id + "B')");
            }
        }

        [Fact]
        public void LookupByTerminalIdGivesADynamicTerminalWithAnIpItsEthernetLink()
        {
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [comm_type]='DYNAMIC' WHERE [terminal_id]='T1'");
            try
            {
                ClientSettings.CRDBParam byId = new ClientSettings().GetTerminalSettingByID("T1");
                Assert.Equal(PayLComm.MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET, byId.DeviceCommType);
                Assert.Equal("127.0.0.1", byId.TermIP);
            }
            finally
            {
                DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [comm_type]='ETHERNET' WHERE [terminal_id]='T1'");   // as seeded
            }
        }

        [Fact]
        public void StatusOfATransactionIsReadFromItsRecord()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>4321</AMOUNT>");
            Driven status = Driver.CreditDebit("22", "<REQ_TRANS_ID>" + sale.Request.payl_trans_id + "</REQ_TRANS_ID>");
            Assert.Equal("0", status.Tag("TransRespCode"));
            Assert.Equal("4321", status.Tag("ProcessedAmount"));
            Assert.Equal(sale.Tag("ProviderTransID"), status.Tag("ProviderTransID"));

            Driven unknown = Driver.CreditDebit("22", "<REQ_TRANS_ID>999999</REQ_TRANS_ID>");
            Assert.Equal("12", unknown.Tag("TransRespCode"));
        }

        [Fact]
        public void BatchCloseSettlesTheTerminalAndNeedsNoAcknowledgement()
        {
            Driver.CreditDebit("00", "<AMOUNT>1500</AMOUNT>");
            Driven close = Driver.CreditDebit("51", "");
            Assert.Equal("0", close.Tag("TransRespCode"));
            Assert.Equal(1, Convert.ToInt32(Column("acked", "tblResponse", close.Request.payl_trans_id)));
        }

        [Fact]
        public void CloseOfAllTerminalsRunsEachTerminalsCloseAndNamesItClosed()
        {
            Driver.CreditDebit("00", "<AMOUNT>1700</AMOUNT>");
            Driver.CreditDebit("00", "<AMOUNT>1800</AMOUNT>");
            Driven close = Driver.CreditDebit("51", "<TERMINAL_NO>ALL</TERMINAL_NO>");
            Assert.Matches(@"^BATCH \d+ CLOSED, ([2-9]|\d\d+) TXN$", close.Tag("HostResponseMsg"));   // the terminal's settlement
            Assert.Equal("0", close.Tag("TransRespCode"));
            Assert.Equal("Closed: T1", close.Tag("TransRespMsg"));
        }

        [Fact]
        public void TipAdjustIsRefusedOutsideTheUSAAndUnknownActionsAreNotSent()
        {
            Driven tip = Driver.CreditDebit("05", "<ORIGINAL_TRANS_ID>1</ORIGINAL_TRANS_ID><TIP_AMT>200</TIP_AMT>");
            Assert.Equal("11", tip.Tag("TransRespCode"));
            Assert.Equal("Tip Adjust not supported for " + GlobalParams.PAYLSetup.Country, tip.Tag("TransRespMsg"));

            Driven unknown = Driver.CreditDebit("80", "<AMOUNT>100</AMOUNT>");
            Assert.Equal("4", unknown.Tag("TransRespCode"));
            Assert.Null(unknown.CrDb.Request);
        }

        [Fact]
        public void DeclineIsMappedRecordedAsFailedAndGetsADeclinedReceipt()
        {
            Driven declined = Driver.CreditDebit("00", "<AMOUNT>1051</AMOUNT>");
            Assert.Equal("11", declined.Tag("TransRespCode"));
            Assert.Equal("DECLINED", declined.Tag("TransRespMsg"));
            string id = declined.Request.payl_trans_id;
            Assert.Null(Column("resp_code", "tblResponse", id));
            Assert.Equal(declined.Tag("TransRespCode"), Column("resp_code", "tblResponseFail", id));
            Assert.False(string.IsNullOrWhiteSpace(declined.Response.recpt_customer));
        }

        [Fact]
        public void ProcessorThatDoesNotAnswerInTimeGivesCode11()
        {
            // a terminal that accepts the connection and never answers: the processor waits on it
            TcpListener silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            PAYLinqSettings saved = GlobalParams.PAYLSetup;
            try
            {
                PAYLinqSettings settings = saved;
                settings.CrDbTransTimeOut = 1500;
                GlobalParams.PAYLSetup = settings;
                DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + ((IPEndPoint)silent.LocalEndpoint).Port + " WHERE [terminal_id]='T1'");
                Driven sale = Driver.CreditDebit("00", "<AMOUNT>700</AMOUNT>");
                Assert.Equal("11", sale.Tag("TransRespCode"));
                Assert.Equal("Communication timeout with terminal", sale.Tag("TransRespMsg"));
            }
            finally
            {
                GlobalParams.PAYLSetup = saved;
                silent.Stop();
                DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
            }
        }
    
        [Fact]
        public void UnacknowledgedTransactionBlocksTheNextUntilItIsAcknowledged()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>900</AMOUNT>");
            string next = Driver.Trans("00", "00", "<AMOUNT>100</AMOUNT>", Driver.NextTransNo());
            Assert.Equal("18", Driver.Tag(service.Send(next), "TransRespCode"));

            string ack = service.Send("<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>" + sale.Request.payl_trans_id + "</REQ_TRANS_ID></TRANS>");
            Assert.Equal("0", Driver.Tag(ack, "TransRespCode"));
            Assert.Equal(1, Convert.ToInt32(Column("acked", "tblResponse", sale.Request.payl_trans_id)));
            // no longer blocked: it goes on to the licence check of a fresh installation
            Assert.Equal("2", Driver.Tag(service.Send(Driver.Trans("00", "00", "<AMOUNT>100</AMOUNT>", Driver.NextTransNo())), "TransRespCode"));

            Assert.Equal("14", Driver.Tag(service.Send("<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>1999</REQ_TRANS_ID></TRANS>"), "TransRespCode"));
        }

        [Fact]
        public void RepeatedRequestIsRefusedAsADuplicateWhileTheFirstIsRecent()
        {
            PAYLinqSettings saved = GlobalParams.PAYLSetup;
            try
            {
                PAYLinqSettings settings = saved;
                settings.DuplicateCheck = true;
                GlobalParams.PAYLSetup = settings;
                Driven sale = Driver.CreditDebit("00", "<AMOUNT>1100</AMOUNT>");
                DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
                string again = Driver.Trans("00", "00", "<AMOUNT>1100</AMOUNT>", sale.Request.trans_no);
                string reply = service.Send(again);
                Assert.Equal("32", Driver.Tag(reply, "TransRespCode"));
                Assert.Equal("Duplicate request", Driver.Tag(reply, "TransRespMsg"));
                Assert.Equal("2", Driver.Tag(service.Send(Driver.Trans("00", "00", "<AMOUNT>1101</AMOUNT>", sale.Request.trans_no)), "TransRespCode"));
            }
            finally
            {
                GlobalParams.PAYLSetup = saved;
            }
        }

        [Fact]
        public void PosTransactionNumberIsAttachedAndTheReceiptsRebuilt()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>2500</AMOUNT>");
            string id = sale.Request.payl_trans_id;
            string reply = service.Send("<TRANS><REQUEST_TYPE>98</REQUEST_TYPE><ACTION_TYPE>23</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>" + id + "</REQ_TRANS_ID><TRANS_NO>4711</TRANS_NO></TRANS>");
            Assert.Equal("0", Driver.Tag(reply, "TransRespCode"));
            Assert.Contains("25.00", Driver.Tag(reply, "CustomerReceipt"));
            Assert.Equal(4711, Convert.ToInt32(Column("trans_no", "tblResponse", id)));
            Assert.Equal("4711", Column("req_trans_id", "tblRequest", id));
            Assert.Equal("19", Driver.Tag(service.Send("<TRANS><REQUEST_TYPE>98</REQUEST_TYPE><ACTION_TYPE>23</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>1999</REQ_TRANS_ID><TRANS_NO>4712</TRANS_NO></TRANS>"), "TransRespCode"));
        }
    
        [Fact]
        public void PcChargeProviderIsServedWithoutATerminal()
        {
            var platforms = GlobalParams.Platforms;
            string provider = GlobalParams.DefaultCRDBProvider;
            RenvoliaPlatform nua = platforms[provider];
            try
            {
                var withPcCharge = new System.Collections.Generic.Dictionary<string, RenvoliaPlatform>(platforms, StringComparer.OrdinalIgnoreCase);
                withPcCharge["PCCHARGE"] = new RenvoliaPlatform { ID = "PCCHARGE", FileName = nua.FileName, PlatformPort = nua.PlatformPort };
                GlobalParams.Platforms = withPcCharge;
                GlobalParams.DefaultCRDBProvider = "PCCHARGE";
                Driven sale = Driver.CreditDebit("00", "<AMOUNT>600</AMOUNT>");
                Assert.IsType<CrDbMsgProcess_NonTerminal>(sale.CrDb);
                Assert.Equal("SERIAL", sale.CrDb.Request.CompType);
                Assert.Equal(string.Empty, sale.CrDb.Request.TerminalId ?? string.Empty);
                // the processor answered: it has no terminal to reach
                Assert.NotEqual("0", sale.Tag("TransRespCode"));
                Assert.NotEqual("Communication timeout with terminal", sale.Tag("TransRespMsg"));
            }
            finally
            {
                GlobalParams.Platforms = platforms;
                GlobalParams.DefaultCRDBProvider = provider;
            }
        }
    
        [Fact]
        public void RouteModeRelaysTheProcessorsTerminalTrafficThroughThePosConnection()
        {
            TcpListener posSide = new TcpListener(IPAddress.Loopback, 0);
            posSide.Start();
            PAYLinqSettings saved = GlobalParams.PAYLSetup;
            try
            {
                PAYLinqSettings settings = saved;
                settings.CrDbTransTimeOut = 1500;
                GlobalParams.PAYLSetup = settings;
                using (TcpClient pos = new TcpClient("127.0.0.1", ((IPEndPoint)posSide.LocalEndpoint).Port))
                using (TcpClient service = posSide.AcceptTcpClient())
                {
                    var sale = System.Threading.Tasks.Task.Run(() => Driver.CreditDebit("00", "<AMOUNT>1400</AMOUNT><MSG_SRC_TYPE>ROUTE</MSG_SRC_TYPE>", "00", service));
                    pos.ReceiveTimeout = 5000;
                    byte[] buffer = new byte[4096];
                    string routed = System.Text.Encoding.ASCII.GetString(buffer, 0, pos.Client.Receive(buffer));
                    // the processor opened the terminal connection on the route port: its first bytes come to the POS,
                    // wrapped with the address of the register's terminal
                    Assert.StartsWith("<TERMINALIP>127.0.0.1</TERMINALIP><TERMINALPORT>" + terminal.Terminal.Port + "</TERMINALPORT><TRANS>GET / HTTP/1.1", routed);
                    Assert.True(sale.Wait(10000));
                    Assert.Equal("11", sale.Result.Tag("TransRespCode"));   // the POS relayed nothing back
                }
            }
            finally
            {
                GlobalParams.PAYLSetup = saved;
                posSide.Stop();
            }
        }
    
        [Fact]
        public void CancelEndsTheProcessorWhichTheNextRequestLaunchesAgain()
        {
            RenvoliaPlatform platform = GlobalParams.Platforms[GlobalParams.DefaultCRDBProvider];
            Func<bool> listening = () =>
            {
                try { using (new TcpClient("127.0.0.1", platform.PlatformPort)) return true; }
                catch (SocketException) { return false; }
            };
            Driven cancel = Driver.CreditDebit("52", "");
            Assert.Null(cancel.CrDb.Request);
            Assert.True(ServiceFixture.WaitFor(() => !listening(), 5000), "the processor has ended");

            GlobalParams.LaunchProviderProcessor(platform);   // as the next request does first
            Assert.True(ServiceFixture.WaitFor(listening, 15000), "the processor runs again");
            GlobalParams.LaunchProviderProcessor(platform);   // and once only
            Assert.Single(GlobalParams.MonoHostedProcesses(platform.FileName));
            Assert.Equal("0", Driver.CreditDebit("00", "<AMOUNT>1600</AMOUNT>").Tag("TransRespCode"));
        }
    }
}
