// Stand-in for the POSitouch POS and its XML file interface, as POSConnect's POS_POSitouch uses it.
// Usage: positouch.exe <folder>   (default ./positouch). It watches four subfolders of <folder>:
//   CheckRequests  REQ_nnnnnn.XML (<OpenChecksRequest>)  -> CheckResponses/OCnnnnnn.XML (the open checks that match
//                  CheckNumber, ServerNumber and TableNumber, each with its CreditCardAuth entries)
//   OrderRequests  ORDERnnnnnn.XML (<Orders><UpdateOrder>) -> OrderResponses/OUTPnnnnnn.XML (<OrderConfirmation>
//                  carrying the CheckNumber and ReferenceNumber of the update, nnnnnn = ReferenceNumber)
// Update functions: 3 adds a credit card authorization to the check, 4 pays and closes the check (the payment
// details must cover the check total), 1 deletes the authorization named by its reference number.
// It keeps its own open checks in memory (seeded below). Decline rules (ResponseCode): check open at a terminal
// (check 2003) 1 "Table is busy", unknown or closed check 3, unknown server 5, zero amount 16, payments short of
// the total on close 17, other functions 7.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;

namespace POSitouchStandIn
{
    class Program
    {
        class Auth { public string Reference, ApprovalCode, CardNumber; public decimal Amount, Gratuity; }
        class Check { public string Number, Server, Table, OpenAtTerminal = ""; public decimal Total, Tax1, ExpectedGratuity; public bool Closed; public List<Auth> Auths = new List<Auth>(); }

        static readonly Dictionary<string, string> Servers = new Dictionary<string, string> { { "21", "ANNA" }, { "22", "MARC" } };
        static readonly List<Check> Checks = new List<Check>
        {
            new Check { Number = "2001", Server = "21", Table = "31", Total = 42.50m, Tax1 = 4.50m },
            new Check { Number = "2002", Server = "21", Table = "32", Total = 15.00m, Tax1 = 1.73m },
            new Check { Number = "2003", Server = "22", Table = "33", Total = 27.80m, Tax1 = 3.20m, OpenAtTerminal = "3" },
            new Check { Number = "2004", Server = "22", Table = "31", Total = 60.00m, Tax1 = 6.90m, ExpectedGratuity = 9.00m },
        };

        static void Main(string[] args)
        {
            string root = Path.GetFullPath(args.Length > 0 ? args[0] : "positouch");
            string checkRequests = Path.Combine(root, "CheckRequests"), checkResponses = Path.Combine(root, "CheckResponses");
            string orderRequests = Path.Combine(root, "OrderRequests"), orderResponses = Path.Combine(root, "OrderResponses");
            foreach (string dir in new[] { checkRequests, checkResponses, orderRequests, orderResponses })
                Directory.CreateDirectory(dir);
            Console.WriteLine("POSitouch stand-in watching " + root);

            while (true)
            {
                foreach (string file in Directory.GetFiles(checkRequests, "REQ_*.XML"))
                    Answer(file, xml => OpenChecks(xml, checkResponses));
                foreach (string file in Directory.GetFiles(orderRequests, "ORDER*.XML"))
                    Answer(file, xml => UpdateOrder(xml, orderResponses));
                Thread.Sleep(50);
            }
        }

        static void Answer(string file, Action<XElement> handler)
        {
            try
            {
                XElement xml = XElement.Parse(File.ReadAllText(file));
                File.Delete(file);
                Console.WriteLine("<= " + Path.GetFileName(file) + " " + xml.ToString(SaveOptions.DisableFormatting));
                handler(xml);
            }
            catch (IOException) { } // still being written: next pass
            catch (Exception e) { Console.WriteLine("Unreadable request " + file + ": " + e.Message); File.Delete(file); }
        }

        static void Write(string folder, string name, XElement content)
        {
            string temp = Path.Combine(folder, name + ".tmp");
            File.WriteAllText(temp, content.ToString(SaveOptions.DisableFormatting));
            File.Move(temp, Path.Combine(folder, name));
            Console.WriteLine("=> " + name + " " + content.ToString(SaveOptions.DisableFormatting));
        }

        static bool Given(string value)
        {
            return !string.IsNullOrWhiteSpace(value) && value != "0";
        }

        static void OpenChecks(XElement req, string folder)
        {
            string check = (string)req.Element("CheckNumber"), server = (string)req.Element("ServerNumber"), table = (string)req.Element("TableNumber");
            IEnumerable<Check> open = Checks.Where(c => !c.Closed
                && (!Given(check) || c.Number == check) && (!Given(server) || c.Server == server) && (!Given(table) || c.Table == table));
            Write(folder, "OC" + (string)req.Element("ResponseFileName") + ".XML", new XElement("OpenChecks",
                new XElement("StoreNumber", "1"),
                new XElement("BusinessDate", DateTime.Now.ToString("yyyyMMdd")),
                open.Select(c => new XElement("Check",
                    new XElement("CheckHeader",
                        new XElement("CheckNumber", c.Number),
                        new XElement("TableNumber", c.Table),
                        new XElement("ServerNumber", c.Server),
                        new XElement("ServerName", Servers[c.Server]),
                        new XElement("CheckTotal", Money(c.Total)),
                        new XElement("Tax1", Money(c.Tax1)),
                        new XElement("TaxTotal", Money(c.Tax1)),
                        new XElement("ExpectedGratuityAmount", Money(c.ExpectedGratuity)),
                        new XElement("OpenAtTerminal", c.OpenAtTerminal)),
                    c.Auths.Select(a => new XElement("CreditCardAuth",
                        new XElement("ReferenceNumber", a.Reference),
                        new XElement("Amount", Money(a.Amount)),
                        new XElement("Gratuity", Money(a.Gratuity)),
                        new XElement("ApprovalCode", a.ApprovalCode),
                        new XElement("CardNumber", a.CardNumber)))))));
        }

        static void UpdateOrder(XElement orders, string folder)
        {
            XElement upd = orders.Element("UpdateOrder") ?? new XElement("UpdateOrder");
            string number = (string)upd.Element("CheckNumber") ?? "", reference = (string)upd.Element("ReferenceNumber") ?? "";
            string server = (string)upd.Element("Check")?.Element("CheckHeader")?.Element("ServerNumber");
            Check check = Checks.FirstOrDefault(c => c.Number == number && !c.Closed);
            int code;
            if (check == null)
                code = 3;
            else if (check.OpenAtTerminal != "")
                code = 1;
            else if (Given(server) && !Servers.ContainsKey(server))
                code = 5;
            else
                code = Apply(check, (string)upd.Element("Function"), upd);

            Write(folder, "OUTP" + reference.PadLeft(6, '0') + ".XML", new XElement("OrderConfirmation",
                new XElement("Transaction",
                    new XElement("CheckNumber", number),
                    new XElement("ReferenceNumber", reference),
                    new XElement("ResponseCode", code),
                    check == null ? null : new XElement("CheckSubTotal", Money(check.Total - check.Tax1)),
                    check == null ? null : new XElement("CheckTax1", Money(check.Tax1)))));
        }

        static int Apply(Check check, string function, XElement upd)
        {
            XElement auth = upd.Element("CreditCardAuth");
            switch (function)
            {
                case "3":
                    decimal amount = Decimal(auth?.Element("Amount"));
                    if (amount <= 0)
                        return 16;
                    check.Auths.Add(new Auth
                    {
                        Reference = (string)auth.Element("ReferenceNumber"),
                        ApprovalCode = (string)auth.Element("ApprovalCode"),
                        CardNumber = (string)auth.Element("CardNumber"),
                        Amount = amount,
                        Gratuity = Decimal(auth.Element("Gratuity")),
                    });
                    return 0;
                case "4":
                    decimal paid = upd.Element("Payment")?.Elements("PaymentDetail").Sum(p => Decimal(p.Element("PaymentAmount"))) ?? 0;
                    if (paid < check.Total)
                        return 17;
                    check.Closed = true;
                    return 0;
                case "1":
                    string reference = (string)auth?.Element("ReferenceNumber");
                    return check.Auths.RemoveAll(a => a.Reference == reference) > 0 ? 0 : 3;
                default:
                    return 7;
            }
        }

        static decimal Decimal(XElement value)
        {
            decimal d;
            return value != null && decimal.TryParse(value.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out d) ? d : 0;
        }

        static string Money(decimal value)
        {
            return value.ToString("F2", CultureInfo.InvariantCulture);
        }
    }
}
