// Stand-in for the JalsaLix POS COM server (CLSID 96F3DEDA-CD1E-48BA-A97C-6205CD6465D7, interface IPixelPTE).
// There is no COM here: this managed class carries the CLSID, and `mono JalsaLixPOS.exe /regserver` registers it
// under HKCR\CLSID\{...}\InprocServer32 (Class, CodeBase, as regasm does) in Mono's registry, where POSConnect's
// POS_JalsaLixPOS.GetPOSConnection finds it. `/unregserver` removes the registration.
// It keeps its own employees, pay methods and open checks (in memory, seeded below, shared by every instance of
// the process) and answers the Pixel XML requests that POSConnect sends:
//   TypeOfRequest 2 pay methods, 5 employee by track data (server number), 4 open transactions (WaiterNumber,
//   TableNumber filters), 1 apply payment (reduces the amount due; a check paid in full is closed).
// Decline rules: check 1003 is open at a station (locked): it is not listed and payments to it are refused (15);
// unknown employee 2, unknown pay method 5, no matching transaction 16 (13 with a table filter), closed check 14.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using ca.renvolia.POS.ThirdPartyPOS;
using Microsoft.Win32;

namespace JalsaLixPOS
{
    [ComVisible(true)]
    [Guid("96F3DEDA-CD1E-48BA-A97C-6205CD6465D7")]
    public class PixelPTE : IPixelPTE
    {
        class Employee { public int EmpNum; public string Track; public string Name; }
        class Check { public int TransNumber, TableNumber, WhoStartedNum, WhoClosedNum, Station; public string TableLabel; public decimal AmountDue, Tax, TotalPaid, TotalTip, Gratuity; public bool Closed; }

        static readonly object Lock = new object();
        static readonly List<Employee> Employees = new List<Employee>
        {
            new Employee { EmpNum = 5, Track = "101", Name = "ALICE" },
            new Employee { EmpNum = 7, Track = "102", Name = "BOB" },
            new Employee { EmpNum = 9, Track = "103", Name = "CAROL" },
        };
        static readonly Dictionary<string, string> PayMethods = new Dictionary<string, string>
        {
            { "1", "CASH" }, { "3", "VISA" }, { "4", "MASTERCARD" }, { "5", "AMEX" }, { "6", "DEBIT" },
        };
        static readonly List<Check> Checks = new List<Check>
        {
            new Check { TransNumber = 1001, TableNumber = 12, TableLabel = "Patio 12", WhoStartedNum = 5, AmountDue = 45.20m, Tax = 5.20m },
            new Check { TransNumber = 1002, TableNumber = 12, TableLabel = "Patio 12", WhoStartedNum = 7, AmountDue = 20.00m, Tax = 2.30m },
            new Check { TransNumber = 1003, TableNumber = 14, TableLabel = "Bar 14", WhoStartedNum = 5, AmountDue = 33.10m, Tax = 3.81m, Station = 2 },
            new Check { TransNumber = 1004, TableNumber = 15, TableLabel = "Room 15", WhoStartedNum = 7, AmountDue = 60.00m, Tax = 6.90m, Gratuity = 9.00m },
        };

        public string ProcessRequest(string paramString)
        {
            XElement req;
            try { req = XElement.Parse(paramString); }
            catch (Exception) { return Error(21, "Request is not valid XML"); }

            lock (Lock)
            {
                switch ((string)req.Element("TypeOfRequest"))
                {
                    case "2": return new XElement("Response", new XElement("PayMethods", PayMethods.Select(m => new XElement("PayMethod", new XElement("MethodIndex", m.Key), new XElement("Descript", m.Value))))).ToString(SaveOptions.DisableFormatting);
                    case "5": return EmployeeInfo((string)req.Element("TrackData"));
                    case "4": return OpenTransactions((string)req.Element("WaiterNumber"), (string)req.Element("TableNumber"));
                    case "1": return ApplyPayment(req);
                    default: return Error(1, "Unknown type of request");
                }
            }
        }

        static string Error(int number, string message)
        {
            return new XElement("Response", new XElement("Status", new XElement("ErrorNum", number), new XElement("Message", message))).ToString(SaveOptions.DisableFormatting);
        }

        static Employee FindEmployee(string id)
        {
            return Employees.FirstOrDefault(e => e.Track == id || e.EmpNum.ToString() == id);
        }

        static string EmployeeInfo(string track)
        {
            Employee emp = Employees.FirstOrDefault(e => e.Track == track);
            if (emp == null)
                return Error(2, "Employee number not found");
            return new XElement("Response", new XElement("Employee", new XElement("EmpNum", emp.EmpNum), new XElement("PosName", emp.Name), new XElement("JobPosNum", 1), new XElement("SecLevel", 1))).ToString(SaveOptions.DisableFormatting);
        }

        static string OpenTransactions(string waiter, string table)
        {
            IEnumerable<Check> open = Checks.Where(c => !c.Closed && c.Station == 0);
            if (!string.IsNullOrEmpty(waiter))
            {
                Employee emp = FindEmployee(waiter);
                if (emp == null)
                    return Error(2, "Employee number not found");
                open = open.Where(c => c.WhoStartedNum == emp.EmpNum);
            }
            if (!string.IsNullOrEmpty(table))
                open = open.Where(c => c.TableNumber.ToString() == table);
            List<Check> list = open.ToList();
            if (list.Count == 0 && !string.IsNullOrEmpty(table))
                return Error(13, "Unable to select table");
            if (list.Count == 0 && !string.IsNullOrEmpty(waiter))
                return Error(16, "Unable to select transaction");

            return new XElement("Response",
                new XElement("Status", new XElement("ErrorNum", 0)),
                new XElement("Transactions", list.Select(c => new XElement("Transaction",
                    new XElement("TransNumber", c.TransNumber),
                    new XElement("TableNumber", c.TableNumber),
                    new XElement("TableLabel", c.TableLabel),
                    new XElement("WhoStartedNum", c.WhoStartedNum),
                    new XElement("WhoStartedName", FindEmployee(c.WhoStartedNum.ToString()).Name),
                    new XElement("RevenueCenter", "1"),
                    new XElement("Status", 1),
                    new XElement("AmountDue", Money(c.AmountDue)),
                    new XElement("TAX1", Money(c.Tax)),
                    new XElement("TotalPaid", Money(c.TotalPaid)),
                    new XElement("TotalTip", Money(c.TotalTip)),
                    new XElement("GratuityAmount", Money(c.Gratuity)),
                    new XElement("EnforcedGrat", c.Gratuity > 0 ? "1" : "0"))))).ToString(SaveOptions.DisableFormatting);
        }

        static string ApplyPayment(XElement req)
        {
            Check check = Checks.FirstOrDefault(c => c.TransNumber.ToString() == (string)req.Element("TransNum"));
            if (check == null)
                return Error(16, "Unable to select transaction");
            if (check.Closed)
                return Error(14, "Transaction is closed");
            if (check.Station != 0)
                return Error(15, "Table, transaction is already opened");
            Employee emp = FindEmployee((string)req.Element("EmployeeNum"));
            if (emp == null)
                return Error(2, "Employee number not found");
            if (!PayMethods.ContainsKey((string)req.Element("MethodNum") ?? ""))
                return Error(5, "Payment method not found");
            decimal amount, tip;
            if (!decimal.TryParse((string)req.Element("Amount"), NumberStyles.Number, CultureInfo.InvariantCulture, out amount) || amount <= 0)
                return Error(17, "Invalid amount");
            decimal.TryParse((string)req.Element("Tip"), NumberStyles.Number, CultureInfo.InvariantCulture, out tip);

            check.AmountDue -= amount;
            check.TotalPaid += amount;
            check.TotalTip += tip;
            if (check.AmountDue <= 0)
            {
                check.Closed = true;
                check.WhoClosedNum = emp.EmpNum;
            }
            return new XElement("Response", new XElement("Status", new XElement("ErrorNum", 0), new XElement("Message", check.Closed ? "Transaction closed" : "Payment applied"))).ToString(SaveOptions.DisableFormatting);
        }

        static string Money(decimal value)
        {
            return value.ToString("F2", CultureInfo.InvariantCulture);
        }
    }

    /// <summary>/regserver (the default) and /unregserver: the COM registration of PixelPTE in Mono's registry.
    /// Kept apart from PixelPTE so that it runs without POSConnect's assembly beside it.</summary>
    public static class Registration
    {
        const string RegistryKey = @"CLSID\{96F3DEDA-CD1E-48BA-A97C-6205CD6465D7}\InprocServer32";

        static int Main(string[] args)
        {
            if (args.Any(a => a.Equals("/unregserver", StringComparison.OrdinalIgnoreCase)))
            {
                Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\{96F3DEDA-CD1E-48BA-A97C-6205CD6465D7}", false);
                Console.WriteLine("JalsaLixPOS stand-in unregistered");
                return 0;
            }
            Register();
            Console.WriteLine("JalsaLixPOS stand-in registered: " + typeof(Registration).Assembly.Location);
            return 0;
        }

        /// <summary>Writes the InprocServer32 registration (Class, Assembly, CodeBase) for this class.</summary>
        public static void Register()
        {
            // regasm also writes a ThreadingModel value of "Both" and a RuntimeVersion value under
            // InprocServer32; this stub writes neither, only the default, Class, Assembly and
            // CodeBase values.
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(RegistryKey))
            {
                key.SetValue("", "mscoree.dll");
                key.SetValue("Class", "JalsaLixPOS.PixelPTE");
                key.SetValue("Assembly", typeof(Registration).Assembly.FullName);
                key.SetValue("CodeBase", new Uri(typeof(Registration).Assembly.Location).AbsoluteUri);
            }
        }
    }
}
