using System;
using System.Linq;
using Xunit;
using ZenbeVia;

namespace CgiProcessors.Tests
{
    /// <summary>
    /// Processors 005 Calmevik, 006 SolmeTra and 017 GlobalCalmevikPATTZSeries, each started as the
    /// service starts it, against the cgi.html terminal stand-in (stubs/cgiterminal: amounts ending
    /// in 51 cents decline, in 98 cents answer after 3 s, in 03 cents get one 403).
    /// </summary>
    [Collection("cgi")]
    public class CgiProcessorTests
    {
        /// <summary>
        /// The collection fixture that xUnit injects; one instance serves every test in the "cgi"
        /// collection, so its processes start only once.
        /// </summary>
        readonly CgiFixture _fx;

        public CgiProcessorTests(CgiFixture fx)
        {
            _fx = fx;
        }

        /// <summary>
        /// Every assertion reads reply elements through this lookup, so tests check elements by
        /// name and as text, never by their position in the reply.
        /// </summary>
        static string T(string reply, string tag)
        {
            return MsgTool.GetXMLTagValue(reply, tag, "");
        }

        // ---- Jobs of all three ----

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Sale_is_approved_for_the_requested_amount(string p)
        {
            // Setting the receipt to "T" plus the key gives each processor its own check text, so
            // the printed-line check below can't match another processor's sale.
            string reply = _fx.Send(p, r => r.CustomValue.Receipt = "T" + p);
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("1250", T(reply, "ProcessAmt"));
            Assert.Matches("^[0-9]{6}$", T(reply, "ProviderTransID"));
            Assert.Equal("VISA", T(reply, "CardCode"));
            Assert.Equal("1111", T(reply, "CardNo"));
            // 006 prints the check number on the terminal before each sale.
            Assert.Equal(p == "006", _fx.Terminal.Printed.Contains("REG: <t><c><b>Check: T" + p + "</b></c></t>"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Refund_is_approved_for_the_requested_amount(string p)
        {
            // The amount 800 differs from the default 1250, so ProcessAmt shows that the processor
            // passed on the requested amount rather than a fixed one.
            string reply = _fx.Send(p, r => { r.Action = "10"; r.Amount = "800"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("800", T(reply, "ProcessAmt"));
        }

        [Theory, InlineData("005", true), InlineData("006", true), InlineData("017", false)]
        public void Void_reverses_the_sale_named_by_its_invoice(string p, bool keepsOriginalAuth)
        {
            // The sale runs first so that its InvoiceNo and ProviderTransID can name the
            // transaction to void; 2000 keeps its amount apart from the default.
            string sale = _fx.Send(p, r => r.Amount = "2000");
            string reply = _fx.Send(p, r =>
            {
                r.Action = "30";
                r.Amount = "2000";
                r.VoidOrigInvoiceNo = T(sale, "InvoiceNo");
                r.VoidOrigAthCode = T(sale, "ProviderTransID");
            });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("2000", T(reply, "ProcessAmt"));
            // The terminal's void carries no auth code: 005 and 006 return the original one.
            Assert.Equal(keepsOriginalAuth ? T(sale, "ProviderTransID") : "", T(reply, "ProviderTransID"));
        }

        [Theory, InlineData("005", "5"), InlineData("006", "5"), InlineData("017", "18")]
        public void Settle_closes_the_batch_and_reports_an_empty_one(string p, string emptyCode)
        {
            // The first settle empties whatever earlier tests left in the batch, so the settle
            // after the single 1000 sale must report exactly 1000; the last settle then finds an
            // empty batch and yields emptyCode, which is 5 or 18.
            _fx.Send(p, r => r.Action = "51");
            _fx.Send(p, r => r.Amount = "1000");
            string reply = _fx.Send(p, r => r.Action = "51");
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("1000", T(reply, "ProcessAmt"));
            // 005 and 006 pass the terminal's own settlement code on; 017 reads it as a decline.
            Assert.Equal(emptyCode, T(_fx.Send(p, r => r.Action = "51"), "ResponseCode"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Menu_returns_the_customers_choice(string p)
        {
            string reply = _fx.Send(p, r =>
            {
                r.Action = "41";
                r.CustomValue.Menu.Title = "Table";
                r.CustomValue.Menu.ItemCount = "3";
                r.CustomValue.Menu.Items = "<Choice>T1</Choice><Choice>T2</Choice><Choice>T3</Choice>";
            });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("T1", T(reply, "MenuChoice"));
        }

        [Fact]
        public void SolmeTra_pages_a_menu_of_more_than_seven_choices()
        {
            string reply = _fx.Send("006", r =>
            {
                r.Action = "41";
                r.CustomValue.Menu.Title = "Server";
                r.CustomValue.Menu.ItemCount = "10";
                // Builds ten Choice elements, S1 through S10, in one string, with ItemCount set to
                // match at 10.
                r.CustomValue.Menu.Items = string.Concat(Enumerable.Range(1, 10).Select(i => "<Choice>S" + i + "</Choice>"));
            });
            // Page one offers S1-S6 and Next; the customer takes Next, then the first of page two.
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("S7", T(reply, "MenuChoice"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Input_returns_what_the_customer_typed(string p)
        {
            string reply = _fx.Send(p, r =>
            {
                // Asks for numeric input of up to three characters; the typed text comes back in
                // the MenuChoice element, here 123.
                r.Action = "42";
                r.CustomValue.Input.Prompt = "Guests";
                r.CustomValue.Input.InputType = "N";
                r.CustomValue.Input.Length = "3";
            });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("123", T(reply, "MenuChoice"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Print_sends_the_receipt_to_the_terminal_printer(string p)
        {
            string reply = _fx.Send(p, r => { r.Action = "43"; r.CustomValue.Receipt = "<t>Thanks " + p + "</t>"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Contains("REG: <t>Thanks " + p + "</t>", _fx.Terminal.Printed);
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Receipt_and_menu_title_with_query_characters_reach_the_terminal_as_written(string p)
        {
            // The receipt carries #, an escaped &amp;, %, + and a colon, all characters with a
            // meaning in a query string; the printed line must match character for character, and
            // the menu below repeats the check with a bare & in its title and a # in a choice.
            string reply = _fx.Send(p, r => { r.Action = "43"; r.CustomValue.Receipt = "<t>Table #12 &amp; Bar: 10% + tip " + p + "</t>"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Contains("REG: <t>Table #12 &amp; Bar: 10% + tip " + p + "</t>", _fx.Terminal.Printed);
            reply = _fx.Send(p, r =>
            {
                r.Action = "41";
                r.CustomValue.Menu.Title = "Table #5 & Bar";
                r.CustomValue.Menu.ItemCount = "2";
                r.CustomValue.Menu.Items = "<Choice>T1 #1</Choice><Choice>T3</Choice>";
            });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("T1 #1", T(reply, "MenuChoice"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Ping_finds_the_terminal(string p)
        {
            Assert.Equal("0", T(_fx.Send(p, r => r.Action = "29"), "ResponseCode"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Menu_cancelled_on_the_terminal_is_code_minus_1(string p)
        {
            // The stand-in's customer cancels a menu that offers no choice.
            string reply = _fx.Send(p, r =>
            {
                r.Action = "41";
                r.CustomValue.Menu.Title = "Table";
                r.CustomValue.Menu.ItemCount = "0";
                r.CustomValue.Menu.Items = "";
            });
            Assert.Equal("-1", T(reply, "ResponseCode"));
            Assert.Equal("", T(reply, "MenuChoice"));
        }

        [Fact]
        public void SolmeTra_serves_when_launched_with_the_port_and_host_only()
        {
            // The launch argument holds only this port and the host, with none of the terminal
            // list, flags or key=value pairs that Start builds; StartWith skips the launch if
            // "006-short" already runs, so this process lasts for the fixture's life.
            int port = CgiFixture.FreePort();
            _fx.StartWith("006-short", "SolmeTra", port, port + "|127.0.0.1");
            Assert.Equal("0", T(_fx.Send("006-short", r => r.Action = "29"), "ResponseCode"));
        }

        [Theory, InlineData("006", "Off", "Off", "Off"), InlineData("017", "Off", "Required", "Required")]
        public void Start_sets_the_prompts_of_each_listed_terminal(string p, string ticket, string table, string clerk)
        {
            // Settings keys are "REG-" plus the key plus a prompt name because Start lists each
            // processor's terminal as host:port:KEY-key:REG-key; the expected values have 006 set
            // all three prompts Off and 017 require table and clerk.
            Assert.Equal(ticket, _fx.Terminal.Settings["REG-" + p + "/Prompt_Ticket"]);
            Assert.Equal(table, _fx.Terminal.Settings["REG-" + p + "/Prompt_Table"]);
            Assert.Equal(clerk, _fx.Terminal.Settings["REG-" + p + "/Prompt_Clerk"]);
        }

        // ---- Jobs of 005 alone ----

        [Theory]
        [InlineData(3, "USA", "", "VISA", "Credit")]
        [InlineData(3, "USA", "DB", "DEBIT", "")]
        [InlineData(2, "USA", "", "DEBIT", "")]
        [InlineData(3, "CAN", "", "VISA", "")]
        public void Calmevik_chooses_credit_or_debit(int flags, string country, string cardType, string card, string menuChoice)
        {
            // Flags 3 with USA is the fixture's default launch, reused under "005"; any other pair
            // starts its own process once per fixture, keyed for example "005-2USA" or "005-3CAN".
            string key = flags == 3 && country == "USA" ? "005" : "005-" + flags + country;
            _fx.Start(key, "Calmevik", flags, country);
            // Traced through the data: flags 3, USA and no card type make the customer menu answer
            // Credit on a VISA; card type DB gives DEBIT with no menu; flags 2 gives DEBIT; CAN
            // gives VISA without asking.
            string reply = _fx.Send(key, r => r.CardType = cardType);
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal(card, T(reply, "CardCode"));
            // Only without a country, card type or single flag to go by is the customer asked.
            Assert.Equal(menuChoice, T(reply, "MenuChoice"));
        }

        [Fact]
        public void Calmevik_sells_on_an_EBT_card()
        {
            // With IsEBT set, EBTType 2 and an amount of 3300, the reply must name the card EBT
            // and process the full amount.
            string reply = _fx.Send("005", r => { r.IsEBT = true; r.EBTType = "2"; r.Amount = "3300"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("3300", T(reply, "ProcessAmt"));
            Assert.Equal("EBT", T(reply, "CardCode"));
        }

        [Fact]
        public void Calmevik_adjusts_the_tip_of_a_sale()
        {
            // CardType CR makes this a credit sale of the default 1250, which the adjustment then
            // finds by its InvoiceNo, the last four of CardNo and its ProviderTransID.
            string sale = _fx.Send("005", r => r.CardType = "CR");
            string reply = _fx.Send("005", r =>
            {
                r.Action = "05";
                r.TipAmount = "200";
                r.OrigInvNum = T(sale, "InvoiceNo");
                r.OrigLast4 = T(sale, "CardNo");
                r.VoidOrigAthCode = T(sale, "ProviderTransID");
            });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("200", T(reply, "TipAmt"));
            // ProcessAmt is the sale plus the tip: 1250 + 200 = 1450.
            Assert.Equal("1450", T(reply, "ProcessAmt"));
        }

        [Fact]
        public void Calmevik_recovers_a_timed_out_sale_by_its_status()
        {
            // The terminal call ends 10 s before TransTO (here after 1 s); the reply comes after 3 s.
            string reply = _fx.Send("005", r => { r.CardType = "CR"; r.Amount = "1298"; r.TransTO = "11000"; });
            // 1298 ends in 98 cents, the delayed case; approval with the full 1298 shows the
            // processor still learned the outcome after its 1 s call gave up.
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("1298", T(reply, "ProcessAmt"));
        }

        // ---- Protocol rules ----

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Terminal_decline_is_code_18_with_the_host_message(string p)
        {
            string reply = _fx.Send(p, r => { r.CardType = "CR"; r.Amount = "1551"; });
            Assert.Equal("18", T(reply, "ResponseCode"));
            Assert.Equal("Transaction decline. Host return message: DECLINED", T(reply, "Verbiage"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Forbidden_reply_is_retried_once(string p)
        {
            // 1203 ends in 03 cents, so the first call gets a 403; approval for 1203 shows the
            // processor sent the request a second time.
            string reply = _fx.Send(p, r => { r.CardType = "CR"; r.Amount = "1203"; });
            Assert.Equal("0", T(reply, "ResponseCode"));
            Assert.Equal("1203", T(reply, "ProcessAmt"));
        }

        [Theory, InlineData("006"), InlineData("017")]
        public void Terminal_silent_past_TransTO_is_code_minus_1(string p)
        {
            string reply = _fx.Send(p, r => { r.CardType = "CR"; r.Amount = "1298"; r.TransTO = "1000"; });
            Assert.Equal("-1", T(reply, "ResponseCode"));
            Assert.Contains("time", T(reply, "Verbiage").ToLowerInvariant());
        }

        [Fact]
        public void Calmevik_refuses_a_TransTO_without_its_10_second_margin()
        {
            // 5000 ms is below 005's 10 s margin, so the sale is refused with -1 and no
            // ProviderTransID.
            string reply = _fx.Send("005", r => { r.CardType = "CR"; r.TransTO = "5000"; });
            Assert.Equal("-1", T(reply, "ResponseCode"));
            Assert.Equal("", T(reply, "ProviderTransID"));
        }

        [Theory, InlineData("005"), InlineData("006"), InlineData("017")]
        public void Unreachable_terminal_is_code_minus_1(string p)
        {
            // The port comes from FreePort and the fixture starts nothing on it, so both a sale
            // and a ping aimed at it must fail with -1, and the ping must carry the fixed
            // not-responding text.
            int closedPort = CgiFixture.FreePort();
            string reply = _fx.Send(p, r => { r.CardType = "CR"; r.SerialPort = closedPort.ToString(); });
            Assert.Equal("-1", T(reply, "ResponseCode"));
            string ping = _fx.Send(p, r => { r.Action = "29"; r.SerialPort = closedPort.ToString(); });
            Assert.Equal("-1", T(ping, "ResponseCode"));
            Assert.Equal("The payment terminal is not responding.", T(ping, "Verbiage"));
        }

        [Theory]
        [InlineData("005", "00", "SERIAL", "1", "-1", "Invalid terminal communcation type")]
        [InlineData("006", "00", "SERIAL", "1", "-1", "Invalid terminal communcation type")]
        [InlineData("017", "00", "SERIAL", "1", "-1", "Invalid terminal communcation type")]
        [InlineData("005", "77", null, null, "-1", "Unsupported functionality: 77")]
        [InlineData("006", "77", null, null, "-1", "Unsupported functionality: 77")]
        [InlineData("017", "77", null, null, "-1", "Unsupported functionality: 77")]
        [InlineData("005", "00", null, "x", "104", null)]
        [InlineData("006", "00", null, "x", "104", null)]
        [InlineData("017", "00", null, "x", "104", null)]
        public void Requests_it_cannot_serve_are_refused(string p, string action, string compType, string serialPort, string code, string verbiage)
        {
            string reply = _fx.Send(p, r =>
            {
                r.Action = action;
                // A null in the data keeps the fixture's default through ??; the rows refuse
                // CompType SERIAL with port 1 as a communication type, Action 77 as unsupported,
                // and a non-numeric SerialPort "x" with code 104.
                r.CompType = compType ?? r.CompType;
                r.SerialPort = serialPort ?? r.SerialPort;
            });
            Assert.Equal(code, T(reply, "ResponseCode"));
            // Rows with a null verbiage check only the code.
            if (verbiage != null)
                Assert.Equal(verbiage, T(reply, "Verbiage"));
        }
    }
}
