/*
 * Holds one POS check, with its integer amounts, its identifying labels and a running list of
 * payment amounts, and turns it to and from a small XML document rooted at Check. Balance and paid
 * state are not stored; they are worked out on each read from amount and the payments list, which
 * ApplyPayment and LoadXml both append to. The XML property is the bridge: reading it calls GetXml
 * and assigning it calls LoadXml, and POSTable uses both to nest checks inside its own XML.
 * POSCheckPayment is a separate plain record that the XML form does not carry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.POS {
    public class POSCheck {
        /// <summary>
        /// Root element name written by GetXml and required by LoadXml; a document whose root is
        /// anything else loads as an all-default check.
        /// </summary>
        public const string __XMLROOTNODENAME = "Check"; private int _balance;
        private int _checkAmount;
        private int _taxAmount;
        private int _tipAmount;
        private bool _tipMandatory;

        public int balance {
            get {
                return GetBalance();
            }
        }

        public int amount {
            get {
                return _checkAmount;
            }
            set {
                _checkAmount = value;
                if (_balance == 0) {
                    _balance = value;
                }
            }
        }

        /// <summary>
        /// Not part of the XML form; only employeeId and employeeName are written and read.
        /// </summary>
        public string employee { get; set; }

        public string employeeId { get; set; }

        public string employeeName { get; set; }

        public string label { get; set; }

        public string number { get; set; }

        /// <summary>
        /// False for null, blank or the text "0", so a server of "0" counts as no server.
        /// </summary>
        public bool hasServerNumber {
            get {
                return (!string.IsNullOrWhiteSpace(server) && (server != "0"));
            }
        }

        /// <summary>
        /// Same rule as hasServerNumber: a tableNumber of "0" or blank counts as no table.
        /// </summary>
        public bool hasTableNumber {
            get {
                return (!string.IsNullOrWhiteSpace(tableNumber) && (tableNumber != "0"));
            }
        }

        /// <summary>
        /// True once balance is zero or below, which includes overpayment and a check whose amount
        /// and payments are all zero.
        /// </summary>
        public bool isPaid {
            get {
                return GetIsPaid();
            }
        }

        public bool IsRefund { get; set; }

        /// <summary>
        /// Any positive splitNumber marks a split; 0 (the constructor default) and negatives do
        /// not.
        /// </summary>
        public bool isSplit {
            get {
                return (splitNumber > 0);
            }
        }

        public List<int> payments { get; set; }

        public string receipt { get; set; }

        public int seat { get; set; }

        public string revenueCenter { get; set; }

        public string server { get; set; }

        /// <summary>
        /// Not written by GetXml or read by LoadXml, so it is lost through an XML round trip.
        /// </summary>
        public string servicingTerminalId { get; set; }

        public int splitNumber { get; set; }

        public string tableLabel { get; set; }

        public string tableNumber { get; set; }

        public int taxAmount {
            get {
                return _taxAmount;
            }
            set {
                _taxAmount = value;
            }
        }

        public int tipAmount {
            get {
                return _tipAmount;
            }
            set {
                _tipAmount = value;
            }
        }

        public bool tipMandatory {
            get {
                return _tipMandatory;
            }
            set {
                _tipMandatory = value;
            }
        }

        /// <summary>
        /// Each read builds a new XML string. Each assignment parses the XML and merges it into
        /// this object without clearing the lists first, so assigning the same XML twice appends
        /// its payments twice.
        /// </summary>
        public string XML {
            get {
                return GetXml();
            }
            set {
                LoadXml(value);
            }
        }

        /// <summary>
        /// Each string becomes the text of one Payment element under PaymentsAppliedJson; the
        /// content itself is never parsed here.
        /// </summary>
        public List<string> paymentsAppliedJson { get; set; } = new List<string>();

        /// <summary>
        /// Not written by GetXml or read by LoadXml, so these entries do not survive an XML round
        /// trip.
        /// </summary>
        public List<POSCheckPayment> CheckPayments { get; set; } = new List<POSCheckPayment>();

        /// <summary>
        /// Sets strings to empty and lists to new instances so GetXml can use them directly.
        /// employeeId, employeeName and revenueCenter stay null, which GetXml's blank tests skip.
        /// </summary>
        public POSCheck() {
            amount = 0;
            label = string.Empty;
            number = string.Empty;
            payments = new List<int>();
            receipt = string.Empty;
            server = string.Empty;
            servicingTerminalId = string.Empty;
            splitNumber = 0;
            tableLabel = string.Empty;
            tableNumber = string.Empty;
            taxAmount = 0;
            tipAmount = 0;
            tipMandatory = false;
        }

        /// <summary>
        /// Runs the default constructor first, so LoadXml has lists to append to and any field it
        /// leaves untouched keeps its default.
        /// </summary>
        public POSCheck(string xml) : this() {
            XML = xml;
        }

        /// <summary>
        /// Appends without checking against the balance; the same amount added twice counts twice.
        /// </summary>
        public void ApplyPayment(int amount) {
            payments.Add(amount);
        }

        /// <summary>
        /// For a positive amount, payments are subtracted: 5000 with payments 2000 and 1000 gives
        /// 2000. For a zero or negative amount they are added: -3000 with a payment of 1000 gives
        /// -2000. An empty list sums to 0, so the balance then equals the amount.
        /// </summary>
        private int GetBalance() {
            if (amount > 0) {
                return (amount - payments.Sum());
            } else {
                return (amount + payments.Sum());
            }
        }

        /// <summary>
        /// Amount, Number, IsRefund, ServerNumber, SplitNumber, TableNumber and Seat are always
        /// written. The rest are written only when non-blank, above zero or true, so a negative tax
        /// or tip is dropped and reads back as 0. Setting InnerText escapes markup characters, so
        /// any string value is stored as text.
        /// </summary>
        private string GetXml() {
            XmlDocument x = new XmlDocument();
            x.AppendChild(x.CreateElement(__XMLROOTNODENAME));

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Amount")).InnerText = amount.ToString();

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Number")).InnerText = number;

            // bool.ToString gives "True" or "False", which bool.Parse in LoadXml reads back.
            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("IsRefund")).InnerText = IsRefund.ToString();
            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("ServerNumber")).InnerText = server;
            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("SplitNumber")).InnerText = splitNumber.ToString();
            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("TableNumber")).InnerText = tableNumber;

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Seat")).InnerText = seat.ToString();

            if (!string.IsNullOrWhiteSpace(employeeId)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("EmployeeId")).InnerText = employeeId;
            }

            if (!string.IsNullOrWhiteSpace(employeeName)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("EmployeeName")).InnerText = employeeName;
            }

            if (!string.IsNullOrWhiteSpace(label)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Label")).InnerText = label;
            }

            if (!string.IsNullOrWhiteSpace(receipt)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Receipt")).InnerText = receipt;
            }

            if (!string.IsNullOrWhiteSpace(revenueCenter)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("RevenueCenter")).InnerText = revenueCenter;
            }

            if (!string.IsNullOrWhiteSpace(tableLabel)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("TableLabel")).InnerText = tableLabel;
            }

            if (taxAmount > 0) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("TaxAmount")).InnerText = taxAmount.ToString();
            }

            if (tipAmount > 0) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("TipAmount")).InnerText = tipAmount.ToString();
            }

            if (tipMandatory) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("TipMandatory")).InnerText = tipMandatory.ToString();
            }

            if (payments.Count > 0) {
                // Written as one comma list: payments 2000 and -500 become "2000,-500", and
                // LoadXml splits the list back on commas.
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Payments")).InnerText = string.Join(",", payments.Select(v => v.ToString()));
            }

            if (paymentsAppliedJson.Count > 0) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("PaymentsAppliedJson"));

                foreach (var p in paymentsAppliedJson) {
                    var node = x.CreateElement("Payment");
                    node.InnerText = p;
                    x[__XMLROOTNODENAME]["PaymentsAppliedJson"].AppendChild(node);
                }
            }

            return x.InnerXml;
        }

        private bool GetIsPaid() {
            return balance <= 0;
        }

        /// <summary>
        /// Fills fields only from elements that are present and non-blank; absent elements leave
        /// current values. Setting InnerXml throws XmlException on text that is not well-formed,
        /// before any field changes. Elements are found by name, so their order does not matter.
        /// </summary>
        private void LoadXml(string xml) {
            XmlDocument x = new XmlDocument();
            // A null resolver stops the document from fetching external resources such as
            // referenced DTDs.
            x.XmlResolver = null;
            x.InnerXml = xml;

            if (x[__XMLROOTNODENAME] == null) {
                return;
            }

            if ((x[__XMLROOTNODENAME]["Amount"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Amount"].InnerText)) {
                // TryParse writes the backing field directly, skipping the amount setter, and
                // stores 0 when the text is not a valid int, so "12.50" becomes 0.
                int.TryParse(x[__XMLROOTNODENAME]["Amount"].InnerText, out _checkAmount);
            }

            if ((x[__XMLROOTNODENAME]["EmployeeId"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["EmployeeId"].InnerText)) {
                employeeId = x[__XMLROOTNODENAME]["EmployeeId"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["EmployeeName"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["EmployeeName"].InnerText)) {
                employeeName = x[__XMLROOTNODENAME]["EmployeeName"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["IsRefund"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["IsRefund"].InnerText)) {
                // bool.Parse throws FormatException on any text that is not a boolean, which ends
                // the load with the earlier fields already set.
                IsRefund = bool.Parse(x[__XMLROOTNODENAME]["IsRefund"].InnerText);
            }

            if ((x[__XMLROOTNODENAME]["Label"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Label"].InnerText)) {
                label = x[__XMLROOTNODENAME]["Label"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["Number"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Number"].InnerText)) {
                number = x[__XMLROOTNODENAME]["Number"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["Receipt"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Receipt"].InnerText)) {
                receipt = x[__XMLROOTNODENAME]["Receipt"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["RevenueCenter"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["RevenueCenter"].InnerText)) {
                revenueCenter = x[__XMLROOTNODENAME]["RevenueCenter"].InnerText;
            }

            int _value;
            if ((x[__XMLROOTNODENAME]["Seat"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Seat"].InnerText)) {
                // Unlike the amount fields, seat keeps its previous value when the text does not
                // parse.
                if (int.TryParse(x[__XMLROOTNODENAME]["Seat"].InnerText, out _value)) {
                    seat = _value;
                }
            }

            if ((x[__XMLROOTNODENAME]["ServerNumber"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["ServerNumber"].InnerText)) {
                server = x[__XMLROOTNODENAME]["ServerNumber"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["SplitNumber"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["SplitNumber"].InnerText)) {
                // Convert.ToInt32 throws on non-numeric text, so a bad SplitNumber ends the load
                // with the earlier fields already set.
                splitNumber = Convert.ToInt32(x[__XMLROOTNODENAME]["SplitNumber"].InnerText);
            }

            if ((x[__XMLROOTNODENAME]["TableLabel"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["TableLabel"].InnerText)) {
                tableLabel = x[__XMLROOTNODENAME]["TableLabel"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["TableNumber"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["TableNumber"].InnerText)) {
                tableNumber = x[__XMLROOTNODENAME]["TableNumber"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["TaxAmount"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["TaxAmount"].InnerText)) {
                int.TryParse(x[__XMLROOTNODENAME]["TaxAmount"].InnerText, out _taxAmount);
            }

            if ((x[__XMLROOTNODENAME]["TipAmount"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["TipAmount"].InnerText)) {
                int.TryParse(x[__XMLROOTNODENAME]["TipAmount"].InnerText, out _tipAmount);
            }

            if ((x[__XMLROOTNODENAME]["TipMandatory"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["TipMandatory"].InnerText)) {
                // Text that is not a boolean sets the flag to false.
                bool.TryParse(x[__XMLROOTNODENAME]["TipMandatory"].InnerText, out _tipMandatory);
            }

            if (x[__XMLROOTNODENAME]["Payments"] != null) {
                // Empty pieces from doubled or trailing commas are dropped and non-integer pieces
                // are skipped: "2000,,x,500" adds 2000 and 500.
                string[] _payments = x[__XMLROOTNODENAME]["Payments"].InnerText.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string p in _payments) {
                    int pAmt = 0;

                    if (int.TryParse(p, out pAmt)) {
                        payments.Add(pAmt);
                    }
                }
            }

            if (x[__XMLROOTNODENAME]["PaymentsAppliedJson"] != null) {
                // Takes every child node whatever its name and appends its text to whatever the
                // list already holds.
                foreach (XmlNode p in x[__XMLROOTNODENAME]["PaymentsAppliedJson"].ChildNodes) {
                    paymentsAppliedJson.Add(p.InnerText);
                }
            }
        }
    }

    public class POSCheckPayment {
        public int Amount { get; set; }

        public int Tip { get; set; }

        public string ReferenceNumber { get; set; }

        public string AuthCode { get; set; }
    }
}
