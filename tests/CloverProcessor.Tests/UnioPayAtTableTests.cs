/*
 * Runs pay-at-table visits against a processor whose table-pay host is a scripted POS, then checks
 * both the terminal's screens and what reached the POS. TablePayHost answers each message from
 * three fixed checks and records every request, so tests can inspect what the processor posted.
 * PayAtTableFixture hands Pos.Answer to a ServicePeer, starts a ProcessorHost pointed at that
 * peer, and connects a terminal on the table-pay port. The fixture, and so the POS state, is
 * shared by every test in the class, so a payment recorded in one test stays on its check for the
 * others.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ca.renvolia.POS;
using ca.renvolia.TablePay;
using Xunit;
using Xunit.Abstractions;
using static CloverProcessor.Tests.ProcessorHost;

namespace CloverProcessor.Tests
{
    /// <summary>
    /// TEST PEER, not product code: the POS behind the service's TablePay host, answering the processor's TablePay
    /// requests with the service's own response form (TablePayResponse XML): server 7 has table 12 (checks 1001 of
    /// 25.00 and 1002 of 40.00) and table 14 (check 1003 of 18.50). Queries filter by server, table and check;
    /// TRANSACTION_BEGIN returns the check and its payment request; postPayment applies the approved amount.
    /// A gift-card &lt;TRANS&gt; is answered as a fresh installation's service does: no Gift licence, so resp_code
    /// SYS_INVALID (2).
    /// </summary>
    public sealed class TablePayHost
    {
        /// <summary>
        /// Keyed by check number. Each write to this dictionary, Requests and GiftRequests happens
        /// under a lock on this dictionary.
        /// </summary>
        readonly Dictionary<string, POSCheck> _checks = new Dictionary<string, POSCheck>();
        /// <summary>
        /// Every parsed table-pay request in arrival order, including those answered with an error;
        /// tests search it with Last or Contains.
        /// </summary>
        public readonly List<TablePayRequest> Requests = new List<TablePayRequest>();
        /// <summary>
        /// The raw text of each gift-card message is kept unparsed, so tests can match fragments of
        /// it.
        /// </summary>
        public readonly List<string> GiftRequests = new List<string>();

        public TablePayHost()
        {
            // Amounts are in cents: 2500 is the 25.00 check that the card test expects to see as
            // Amount 2500 on the terminal.
            Add("12", "1001", 2500); Add("12", "1002", 4000); Add("14", "1003", 1850);
        }

        void Add(string table, string number, int amount)
        {
            // Every check belongs to server 7 and starts with no payments, so a query for any
            // other server finds nothing.
            _checks[number] = new POSCheck { number = number, tableNumber = table, server = "7", amount = amount, payments = new List<int>() };
        }

        /// <summary>
        /// Returns the XML reply to one message. A gift-card TRANS message gets a fixed refusal,
        /// anything that is not a TablePayRequest gets null, and everything else gets a
        /// TablePayResponse built from the current checks.
        /// </summary>
        public string Answer(string message)
        {
            if (message.StartsWith("<TRANS>"))
            {
                lock (_checks) GiftRequests.Add(message);
                // TransRespCode 2 with a zero processed amount; the gift-card test expects this
                // message text on the terminal and no postPayment afterwards.
                return "<TRANS><PAYLinqTransId>0</PAYLinqTransId><ProcessedAmount>0</ProcessedAmount><TransRespCode>2</TransRespCode>" +
                       "<TransRespMsg>Gift card not licensed</TransRespMsg><ProviderTransID></ProviderTransID><CustomerReceipt></CustomerReceipt></TRANS>";
            }
            if (!message.Contains("<TablePayRequest")) return null;
            var request = new TablePayRequest(message);
            var response = new TablePayResponse();
            lock (_checks)
            {
                Requests.Add(request);
                // Only checks with a balance above zero count as open. Once a check's balance
                // reaches zero, later queries skip it and TRANSACTION_BEGIN refuses it.
                var open = _checks.Values.Where(c => c.balance > 0).ToList();
                switch (request.RequestType)
                {
                    case RequestTypes.query:
                    case RequestTypes.QUERY_CHECKBYCHECKNUMBER:
                    case RequestTypes.QUERY_CHECKSBYSERVERNUMBER:
                    case RequestTypes.QUERY_CHECKSBYTABLENUMBER:
                    case RequestTypes.QUERY_TABLESBYSERVERNUMBER:
                        // Every query type shares this path, and the server is checked first. With
                        // server 99 no open check matches, so the reply is server-not-found; the
                        // unknown-server test expects that to send the terminal back to the server
                        // prompt.
                        if (open.All(c => c.server != request.Server)) { response.responseCode = ResultCodes.ERROR_SERVERNOTFOUND; break; }
                        // An empty table or check number means no filter on that field. Example:
                        // server 7, table 12 and no check gives 1001 and 1002 while both are open.
                        var found = open.Where(c => (string.IsNullOrEmpty(request.Table) || c.tableNumber == request.Table) && (string.IsNullOrEmpty(request.Check) || c.number == request.Check)).ToList();
                        if (found.Count == 0) { response.responseCode = ResultCodes.ERROR_CHECKNOTFOUND; break; }
                        // Grouping by table gives one POSTable per table, so table 12's two checks
                        // come back under a single Table 12 entry.
                        foreach (var g in found.GroupBy(c => c.tableNumber))
                            response.tables.Add(new POSTable { tableNumber = g.Key, tableName = "Table " + g.Key, server = "7", checks = g.ToList() });
                        break;
                    case RequestTypes.TRANSACTION_BEGIN:
                        {
                            POSCheck check;
                            // Unlike the queries, this looks the check up directly and ignores the
                            // server. A null or unknown check number, or a zero balance, gives
                            // check-not-found.
                            if (!_checks.TryGetValue(request.Check ?? string.Empty, out check) || check.balance <= 0) { response.responseCode = ResultCodes.ERROR_CHECKNOTFOUND; break; }
                            response.tables.Add(new POSTable { tableNumber = check.tableNumber, server = "7", checks = new List<POSCheck> { check } });
                            response.paymentRequest.Action = "00";
                            // The amount due is the whole remaining balance in cents, sent with
                            // action 00.
                            response.paymentRequest.Amount = check.balance.ToString();
                            // The count includes this request, so the id is RT5 when this is the
                            // fifth request the host has seen, and ids differ between
                            // transactions.
                            response.paymentRequest.RenvoliaTransactionId = "RT" + Requests.Count;
                            break;
                        }
                    case RequestTypes.postPayment:
                        {
                            POSCheck check;
                            int paid;
                            // postPayment does not look at the balance, so a post to an already
                            // paid check is still recorded.
                            if (!_checks.TryGetValue(request.Check ?? string.Empty, out check)) { response.responseCode = ResultCodes.ERROR_CHECKNOTFOUND; break; }
                            // The approved amount is in cents. If it does not parse, TryParse
                            // leaves paid at 0 and a zero payment is recorded.
                            int.TryParse(request.PaymentResponse.ApprovedAmount, out paid);
                            check.payments.Add(paid);
                            // Worked example: 1850 / 100.0 formatted F2 is 18.50, giving CHECK
                            // 1003 PAID 18.50, the receipt the cash test expects on the last
                            // screen.
                            response.receipts.Add("CHECK " + check.number + " PAID " + (paid / 100.0).ToString("F2"));
                            break;
                        }
                }
            }
            // Request types not handled above fall through the switch and return the response as
            // built so far.
            return response.Xml;
        }
    }

    /// <summary>Processor 001 with UNIO pay-at-table; the terminal stand-in talks TLS (port P + 10).</summary>
    public sealed class PayAtTableFixture : IDisposable
    {
        public readonly TablePayHost Pos = new TablePayHost();
        public readonly ServicePeer Service;
        public readonly ProcessorHost Processor;
        public readonly UnioTerminal.Terminal Terminal;

        public PayAtTableFixture()
        {
            // The peer is given Pos.Answer as its reply function.
            Service = new ServicePeer(Pos.Answer);
            int unioPort = UnioFixture.FreeUnioPort();
            // The settings enable table-pay with credit/debit, cash and gift card, set the
            // table-pay port to unioPort, turn SSL for terminals on, and place the table-pay host
            // at this peer's port. The terminal below connects to that same unioPort.
            Processor = new ProcessorHost(port => port + "||||||TRUE|||1||FALSE|FALSE|3|unioenabled=True|enabletablepay=True|serverpromptenabled=true" +
                "|tablepaypaymentmethod_creditdebit=True|tablepaypaymentmethod_cash=True|tablepaypaymentmethod_giftcard=True|tablepayport=" + unioPort +
                "|useSSLForTerminals=True|tablepayhostip=127.0.0.1|tablepayhostport=" + Service.Port);
            Terminal = new UnioTerminal.Terminal(0, "127.0.0.1", unioPort, true);
        }

        /// <summary>
        /// The processor is disposed before the terminal and the peer it talks to.
        /// </summary>
        public void Dispose() { Processor.Dispose(); Terminal.Dispose(); Service.Dispose(); }
    }

    public class UnioPayAtTableTests : IClassFixture<PayAtTableFixture>
    {
        readonly PayAtTableFixture _f;
        readonly ITestOutputHelper _out;
        /// <summary>
        /// xUnit passes the shared fixture and a per-test output helper.
        /// </summary>
        public UnioPayAtTableTests(PayAtTableFixture f, ITestOutputHelper output) { _f = f; _out = output; }

        /// <summary>
        /// Asks the terminal to play one visit and logs every screen to the test output, so a
        /// failed assertion can be read against the whole screen sequence.
        /// </summary>
        List<XElement> Visit(UnioTerminal.Terminal.Visit visit)
        {
            var screens = _f.Terminal.PayAtTable(visit);
            foreach (var s in screens) _out.WriteLine(s.ToString());
            return screens;
        }

        /// <summary>
        /// Joins the text of every TEXT element on all screens with " | ", so tests can search for
        /// messages without knowing which screen shows them.
        /// </summary>
        static string Texts(IEnumerable<XElement> screens) { return string.Join(" | ", screens.SelectMany(x => x.Descendants("TEXT")).Select(t => t.Value)); }

        [Fact]
        public void TransactionFlagsNone_LoadBackAsNone()
        {
            // Round-trips the None flag through the XML property of a second instance.
            var sent = new ca.renvolia.UNIO.UNIOMessage.TransactionDetail { ConfigurationFlags = ca.renvolia.UNIO.UNIOMessage.TransactionDetail.TablePayConfigurationFlags.None };
            var loaded = new ca.renvolia.UNIO.UNIOMessage.TransactionDetail { XML = sent.XML };
            Assert.Equal(ca.renvolia.UNIO.UNIOMessage.TransactionDetail.TablePayConfigurationFlags.None, loaded.ConfigurationFlags);
        }

        [Fact]
        public void Cash_PaysTheCheckAndPrintsThePosReceipt()
        {
            var screens = Visit(new UnioTerminal.Terminal.Visit { Server = "7", Table = "14", Method = "CASH" });
            // The action code of each screen in order; each visit test here expects 999 on the
            // last screen.
            Assert.Equal(new[] { 20, 10, 10, 10, 20, 999 }, screens.Select(x => (int)x.Element("ACTION")));
            Assert.Equal("18.50", UnioTerminal.Terminal.LayoutAttribute(screens[4], "amount"));
            Assert.Equal("CHECK 1003 PAID 18.50", (string)screens.Last().Descendants("PRINTDETAIL").Single());
            // On the POS side there must be a CASH post for the full 1850 cents.
            var post = _f.Pos.Requests.Last(r => r.RequestType == RequestTypes.postPayment && r.Check == "1003");
            Assert.Equal("CASH", post.PaymentResponse.CardType);
            Assert.Equal("1850", post.PaymentResponse.ApprovedAmount);
        }

        [Fact]
        public void Card_InFrench_PaysOnTheTerminal()
        {
            var screens = Visit(new UnioTerminal.Terminal.Visit { Language = "fr", Server = "7", Table = "12", Check = "1001", Method = "CREDITDEBIT" });
            // Only the table-choice title is expected in French; the check screen's title is
            // expected untranslated.
            Assert.Equal("Choisir une table", UnioTerminal.Terminal.LayoutAttribute(screens[1], "title"));
            Assert.Equal("Table <x>, Check <y>", UnioTerminal.Terminal.LayoutAttribute(screens[3], "title"));
            var execute = screens[4];
            Assert.Equal(200, (int)execute.Element("ACTION"));
            // The execute screen carries the amount in cents from TRANSACTION_BEGIN, here the full
            // 2500 balance of check 1001.
            Assert.Equal("2500", execute.Descendants("EXTRA").Single(e => (string)e.Element("NAME") == "Amount").Element("VALUE").Value);
            Assert.Equal(999, (int)screens.Last().Element("ACTION"));
            var post = _f.Pos.Requests.Last(r => r.RequestType == RequestTypes.postPayment && r.Check == "1001");
            Assert.Equal("2500", post.PaymentResponse.ApprovedAmount);
            Assert.Equal("M/C", post.PaymentResponse.CardType);
            Assert.Matches("^[A-Z0-9]{6}$", post.PaymentResponse.AuthCode);
        }

        [Fact]
        public void DeclinedCard_ReturnsToTheMethods_ThenAPartialPaymentLeavesTheBalance()
        {
            // A first visit at 10.51 is expected to be declined. The processor must then cancel
            // the transaction with the POS and post nothing for check 1002.
            var declined = Visit(new UnioTerminal.Terminal.Visit { Server = "7", Table = "12", Check = "1002", Method = "CREDITDEBIT", AmountToPay = "10.51" });
            Assert.Contains("DECLINED", Texts(declined));
            Assert.Equal(999, (int)declined.Last().Element("ACTION"));
            Assert.Contains(_f.Pos.Requests, r => r.RequestType == RequestTypes.TRANSACTION_CANCEL && r.Check == "1002");
            Assert.DoesNotContain(_f.Pos.Requests, r => r.RequestType == RequestTypes.postPayment && r.Check == "1002");

            // A second visit at 10.00 is approved and posted as 1000, so of the 40.00 check, 30.00
            // is expected as due when the method screen shows again.
            var partial = Visit(new UnioTerminal.Terminal.Visit { Server = "7", Table = "12", Check = "1002", Method = "CREDITDEBIT", AmountToPay = "10.00" });
            Assert.Equal("1000", _f.Pos.Requests.Last(r => r.RequestType == RequestTypes.postPayment && r.Check == "1002").PaymentResponse.ApprovedAmount);
            var again = partial.Last(x => UnioTerminal.Terminal.LayoutAttribute(x, "tag") == "PAYMENTMETHOD");
            Assert.Equal("30.00", UnioTerminal.Terminal.LayoutAttribute(again, "due"));
        }

        [Fact]
        public void GiftCard_GoesToTheService_WhichRefusesItWithoutALicence()
        {
            // A 5.00 gift payment is expected as AMOUNT 500 in the raw message sent to the
            // service, which refuses it.
            var screens = Visit(new UnioTerminal.Terminal.Visit { Server = "7", Table = "12", Check = "1002", Method = "GIFTCARD", AmountToPay = "5.00" });
            Assert.Equal("GIFT", UnioTerminal.Terminal.LayoutAttribute(screens[4], "tag"));
            Assert.Contains("<PROVIDER>PTREE</PROVIDER><CARD_NO>6000000000000001</CARD_NO>", _f.Pos.GiftRequests.Last());
            Assert.Contains("<AMOUNT>500</AMOUNT>", _f.Pos.GiftRequests.Last());
            Assert.Contains("Gift card not licensed", Texts(screens));
            Assert.DoesNotContain(_f.Pos.Requests, r => r.RequestType == RequestTypes.postPayment && r.PaymentResponse.CardType == "GIFT");
            Assert.Equal(999, (int)screens.Last().Element("ACTION"));
        }

        [Fact]
        public void SemiIntegratedSale_OverTls()
        {
            // A plain semi-integrated sale sent straight to the processor, with SerialPort
            // carrying the terminal's port, on the fixture configured for SSL terminals.
            string r = _f.Processor.Send("<ReqInfo><Amount>1999</Amount><Action>00</Action><TransTO>20000</TransTO><CompType>127.0.0.1</CompType><SerialPort>" +
                _f.Terminal.Port + "</SerialPort></ReqInfo>");
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("1999", Tag(r, "ProcessAmt"));
            Assert.Equal("0", Tag(r, "TipAmt"));
        }

        [Fact]
        public void UnknownServer_IsAskedAgain()
        {
            // Only the server is given, so the visit ends after the server prompt is shown again.
            var screens = Visit(new UnioTerminal.Terminal.Visit { Server = "99" });
            Assert.Equal("SERVERTABLECHECK", UnioTerminal.Terminal.LayoutAttribute(screens[1], "tag"));
            Assert.Contains("Server not found.", Texts(screens));
            Assert.Equal(999, (int)screens.Last().Element("ACTION"));
        }
    }
}
