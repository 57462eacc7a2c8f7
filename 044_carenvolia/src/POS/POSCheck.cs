/*
 * Holds one restaurant check (its amount, tax, tip, table, server and the payments applied to it)
 * and converts it to and from a flat Check XML element. Reading the XML property builds a fresh
 * document from the current fields. Assigning it parses the text and copies each recognised child
 * element into the fields, so absent elements leave their constructor defaults. Balance and paid
 * state are not stored but computed on every read from amount and the payments list, which both
 * ApplyPayment and LoadXml append to. POSCheckPayment is a plain holder for one payment's amount,
 * tip and reference data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.POS
{
   public class POSCheck
       //Representation of Restaurant XSD v1.10
   {
       #region PROPERTIES
        /// <summary>
        /// Root element name that GetXml writes and LoadXml requires; POSRequest nests each check's
        /// XML under its Checks node and reloads each child element through this name.
        /// </summary>
        public const string __XMLROOTNODENAME = "Check";
        private int _balance;
        private int _checkAmount;
        private int _taxAmount;
        private int _tipAmount;
        private bool _tipMandatory;
        /// <summary>
        /// Opaque strings, each written as the text of its own Payment element under
        /// PaymentsAppliedJson; their content is never parsed here.
        /// </summary>
        public List<string> paymentsAppliedJson { get; set; } = new List<string>();
        /// <summary>
        /// Not written by GetXml or read by LoadXml, so its entries don't survive an XML round
        /// trip.
        /// </summary>
        public List<POSCheckPayment>CheckPayments { get; set; } = new List<POSCheckPayment>();

        public int balance
        { get { return GetBalance(); } }
        /// <summary>
        /// Setting amount also copies the value into _balance while that field is still 0; the
        /// public balance is computed by GetBalance instead.
        /// </summary>
        public int amount
        {
            get { return _checkAmount; }
            set
            {
                _checkAmount = value;
                //Put the full value in the balance if it is 0
                if (_balance == 0) _balance = value;
            }
        }
        public string employee { get; set; }
        public string employeeId { get; set; }
        public string employeeName { get; set; }
        public string label { get; set; }
        public string number { get; set; }
        /// <summary>
        /// A server of "0" counts as absent, the same as null or whitespace.
        /// </summary>
        public bool hasServerNumber
        {
            get
            {
                return !string.IsNullOrWhiteSpace(server) && server != "0";
            }
        }
        /// <summary>
        /// As with hasServerNumber, a table of "0" counts as no table.
        /// </summary>
        public bool hasTableNumber
        {
            get
            {
                return !string.IsNullOrWhiteSpace(tableNumber) && tableNumber != "0";
            }
        }
        /// <summary>
        /// True whenever balance is zero or below, so an overpaid check (balance -50) and a refund
        /// whose balance is still negative both count as paid.
        /// </summary>
        public bool isPaid
        { get { return GetIsPaid(); } }
        public bool IsRefund { get; set; }
        /// <summary>
        /// Any splitNumber above 0 marks a split; 0, the constructor default, and negative numbers
        /// do not.
        /// </summary>
        public bool isSplit { get { return splitNumber > 0; } }
        /// <summary>
        /// Amounts applied against the check, in the order added; their sum drives balance, and
        /// GetXml writes them as one comma-separated element.
        /// </summary>
        public List<int> payments { get; set; }
        public string receipt { get; set; }
        public int seat { get; set; }
        public string revenueCenter { get; set; }
        public string server { get; set; }
        public string servicingTerminalId { get; set; }
        public int splitNumber { get; set; }
        public string tableLabel { get; set; }
        public string tableNumber { get; set; }
        public int taxAmount { get { return _taxAmount; } set { _taxAmount = value; } }
        public int tipAmount { get { return _tipAmount; } set { _tipAmount = value; } }
        public bool tipMandatory { get { return _tipMandatory; } set { _tipMandatory = value; } }
        /// <summary>
        /// Reading rebuilds the XML from the current fields on each call; writing merges the parsed
        /// values into this instance rather than resetting it, so the lists gain entries.
        /// </summary>
        public string XML { get { return GetXml(); } set { LoadXml(value); } }
        #endregion
        #region METHODS
        /// <summary>
        /// Gives the strings non-null empty values so the elements GetXml always writes (Number,
        /// ServerNumber, TableNumber) get text.
        /// </summary>
        public POSCheck()
        {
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
        /// The default constructor runs first, so fields whose elements are missing from xml keep
        /// their defaults.
        /// </summary>
        public POSCheck(string xml) : this()
        {
            XML = xml;
        }
         /// <summary>
        /// Moves an amount received for payment against the Amount
        /// </summary>
        /// <param name="amount"></param>
        public void ApplyPayment(int amount)
        {
            // The amount is appended as given, with no check on its size or sign; balance reflects
            // it on its next read.
            payments.Add(amount);
        }
        /// <summary>
        /// Subtracts the payment total for positive amounts and adds it otherwise. Example: amount
        /// 1000 with payments 400 and 250 gives 350; a refund amount of -500 with a payment of 200
        /// gives -300, moving toward 0 from below. An amount of 0 takes the second branch.
        /// </summary>
        private int GetBalance()
        {
            if (amount > 0)
            {
                return amount - payments.Sum();
            }
            else
            {
                //For refund checks, the number should be negative
                return amount + payments.Sum();
            }
        }
        private string GetXml()
        {
            // Starts a fresh document on each call; xmlDoc[__XMLROOTNODENAME] finds the root
            // element by name for every append.
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            // These seven elements are written even when empty or zero; the later ones appear only
            // when they carry a value.
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Amount")).InnerText = amount.ToString();
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Number")).InnerText = number;
            // bool.ToString writes "True" or "False", which bool.Parse in LoadXml reads back.
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("IsRefund")).InnerText =
                this.IsRefund.ToString();
            // The server property goes out under the element name ServerNumber, which LoadXml
            // reads back into server.
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = server;
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("SplitNumber")).InnerText = splitNumber.ToString();
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = tableNumber;
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Seat")).InnerText = seat.ToString();
            
            if (!string.IsNullOrWhiteSpace(employeeId)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("EmployeeId")).InnerText = employeeId; }
            if (!string.IsNullOrWhiteSpace(employeeName)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("EmployeeName")).InnerText = employeeName; }
            if (!string.IsNullOrWhiteSpace(label)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Label")).InnerText = label; }
            if (!string.IsNullOrWhiteSpace(receipt)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Receipt")).InnerText = receipt; }
            if (!string.IsNullOrWhiteSpace(revenueCenter)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("RevenueCenter")).InnerText = revenueCenter; }
            if (!string.IsNullOrWhiteSpace(tableLabel)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TableLabel")).InnerText = tableLabel; }

            // Tax and tip are written only when above 0, so a zero or negative value is omitted
            // and a fresh instance reads it back as the default 0.
            if (taxAmount > 0) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TaxAmount")).InnerText = taxAmount.ToString(); }
            if (tipAmount > 0) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TipAmount")).InnerText = tipAmount.ToString(); }
            // Only a true flag is written; false is expressed by the element's absence.
            if (tipMandatory == true) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TipMandatory")).InnerText = tipMandatory.ToString(); }
            // Example: payments 400 and 250 become the text "400,250".
            if (payments.Count > 0) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Payments")).InnerText = String.Join(",", payments.Select(x => x.ToString()));  }
            if (paymentsAppliedJson.Count > 0)
            {
                // Each JSON string becomes its own Payment child, so any commas inside it stay
                // intact, unlike the comma-joined Payments element.
                XmlNode jsonParentNode = xmlDoc.CreateElement("PaymentsAppliedJson");
                xmlDoc[__XMLROOTNODENAME].AppendChild(jsonParentNode);
                foreach (string json in paymentsAppliedJson)
                {
                    XmlNode jsonNode = xmlDoc.CreateElement("Payment");
                    jsonNode.InnerText = json;
                    xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"].AppendChild(jsonNode);
                }
            }

            // The document's InnerXml is just the Check element with no XML declaration, which
            // lets POSRequest splice it into its own document.
            return xmlDoc.InnerXml;
        }
        private bool GetIsPaid()
        {
            return balance <= 0;
        }
        private void LoadXml(string xml)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // A null resolver stops external entities or DTDs referenced by the text from being
            // fetched.
            xmlDoc.XmlResolver = null;
            // Malformed text makes this assignment throw, and this method has no catch.
            xmlDoc.InnerXml = xml;
            // A document whose root isn't Check leaves every field unchanged.
            if (xmlDoc[__XMLROOTNODENAME] == null) { return; }

             // TryParse writes straight into the backing field, bypassing the amount setter;
             // unparseable text such as "12.50" stores 0 rather than keeping the old amount.
             if (xmlDoc[__XMLROOTNODENAME]["Amount"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Amount"].InnerText))
                { int.TryParse(xmlDoc[__XMLROOTNODENAME]["Amount"].InnerText, out _checkAmount); }

            if (xmlDoc[__XMLROOTNODENAME]["EmployeeId"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["EmployeeId"].InnerText))
                { employeeId = xmlDoc[__XMLROOTNODENAME]["EmployeeId"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["EmployeeName"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["EmployeeName"].InnerText))
                { employeeName = xmlDoc[__XMLROOTNODENAME]["EmployeeName"].InnerText; }

            // bool.Parse accepts true or false in any letter case; any other text throws out of
            // LoadXml.
            if (xmlDoc[__XMLROOTNODENAME]["IsRefund"] != null &&
               !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["IsRefund"].InnerText)) { IsRefund = bool.Parse(xmlDoc[__XMLROOTNODENAME]["IsRefund"].InnerText); }

            if (xmlDoc[__XMLROOTNODENAME]["Label"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Label"].InnerText)) { label = xmlDoc[__XMLROOTNODENAME]["Label"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["Number"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Number"].InnerText)) { number = xmlDoc[__XMLROOTNODENAME]["Number"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["Receipt"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Receipt"].InnerText)) { receipt = xmlDoc[__XMLROOTNODENAME]["Receipt"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["RevenueCenter"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["RevenueCenter"].InnerText)) { revenueCenter = xmlDoc[__XMLROOTNODENAME]["RevenueCenter"].InnerText; }

            int intOut = 0;
            // Unlike Amount, Seat is assigned only when parsing succeeds, so bad text keeps the
            // previous seat.
            if (xmlDoc[__XMLROOTNODENAME]["Seat"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Seat"].InnerText) && int.TryParse(xmlDoc[__XMLROOTNODENAME]["Seat"].InnerText, out intOut)) { seat = intOut; }

            if (xmlDoc[__XMLROOTNODENAME]["ServerNumber"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["ServerNumber"].InnerText)) { server = xmlDoc[__XMLROOTNODENAME]["ServerNumber"].InnerText; }

            // Convert.ToInt32 throws on non-numeric text instead of defaulting to 0.
            if (xmlDoc[__XMLROOTNODENAME]["SplitNumber"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["SplitNumber"].InnerText)) { splitNumber = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME]["SplitNumber"].InnerText); }

            if (xmlDoc[__XMLROOTNODENAME]["TableLabel"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TableLabel"].InnerText)) { tableLabel = xmlDoc[__XMLROOTNODENAME]["TableLabel"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["TableNumber"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TableNumber"].InnerText)) { tableNumber = xmlDoc[__XMLROOTNODENAME]["TableNumber"].InnerText; }

            if (xmlDoc[__XMLROOTNODENAME]["TaxAmount"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TaxAmount"].InnerText))
                { int.TryParse(xmlDoc[__XMLROOTNODENAME]["TaxAmount"].InnerText, out _taxAmount); }

            if (xmlDoc[__XMLROOTNODENAME]["TipAmount"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TipAmount"].InnerText))
                { int.TryParse(xmlDoc[__XMLROOTNODENAME]["TipAmount"].InnerText, out _tipAmount); }

            // On unparseable text, bool.TryParse stores false.
            if (xmlDoc[__XMLROOTNODENAME]["TipMandatory"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TipMandatory"].InnerText))
                { bool.TryParse(xmlDoc[__XMLROOTNODENAME]["TipMandatory"].InnerText, out _tipMandatory); }

            // Payments are appended to the existing list rather than replacing it. Empty pieces
            // and non-integers are skipped, so "400,,abc,250" adds 400 and 250.
            if (xmlDoc[__XMLROOTNODENAME]["Payments"] != null)
            {
                foreach (var item in xmlDoc[__XMLROOTNODENAME]["Payments"].InnerText.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int _out = 0;
                    if (int.TryParse(item, out _out))
                    {
                        payments.Add(_out);
                    }
                }
            }
            if(xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"] != null)
            {
                // Every child is taken whatever its element name, and its inner text is appended.
                foreach(XmlNode node in xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"].ChildNodes)
                {
                    this.paymentsAppliedJson.Add(node.InnerText);
                }
            }
        }
        
        #endregion
    }
    /// <summary>
    /// Holds one payment's amount, tip, reference number and authorisation code; POSCheck keeps a
    /// list of these but doesn't serialise it.
    /// </summary>
    public class POSCheckPayment
    {
        public int Amount { get; set; }
        public int Tip { get; set; }
        public string ReferenceNumber { get; set; }
        public string AuthCode { get; set; }
    }
}
