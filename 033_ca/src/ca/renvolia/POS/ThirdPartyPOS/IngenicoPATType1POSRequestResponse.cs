/*
 * Builds the outgoing POS request as XML from string properties and reads a POS response XML back
 * into the same properties. Reading the XML property calls GetXml, which always writes a
 * POSRequest root with Ident and POSDefaultInfo elements, plus a Payment element when Payment is
 * non-empty. Setting XML calls LoadXml, which acts only on a POSResponse root: it appends parsed
 * checks to Checks and copies a few header attributes onto the object. The string constructor runs
 * the parameterless one first, so any value the response does not supply keeps its default. One
 * instance can therefore be filled, serialized as a request, and later loaded with the answer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using PayLTool;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// One object serves both directions: request fields are written by GetXml and response fields
    /// are filled by LoadXml, and both read and write the same properties.
    /// </summary>
    [Serializable]
    class IngenicoPATType1POSRequestResponse
    {
        /// <summary>
        /// GetXml always writes this root and LoadXml only reads the response root, so loading this
        /// class's own output changes nothing.
        /// </summary>
        public const string __XMLROOTNODEREQUEST = "POSRequest";
        public const string __XMLROOTNODERESPONSE = "POSResponse";

        public string CheckAmount { get; set; }
        public string CheckBalance { get; set; }
        public string CheckNumber { get; set; }
        /// <summary>
        /// LoadXml appends and never clears, so loading a second response adds its checks after
        /// those already held.
        /// </summary>
        public List<ExternalCheck> Checks { get; set; }
        public string ErrorCode { get; set; }
        public string Result { get; set; }
        public string ResultText { get; set; }
        /// <summary>
        /// Neither GetXml nor LoadXml touches this flag; it travels only on the object.
        /// </summary>
        public bool ResponseRequired { get; set; }
        public string ServerNumber { get; set; }
        public string TableNumber { get; set; }
        public List<ExternalTable> Tables { get; set; }
        /// <summary>
        /// The setter ignores null or blank values and trims the rest, so the property never
        /// becomes blank: " T1 " is stored as "T1", and "" keeps the previous value.
        /// </summary>
        private string _terminalSerialNumber = "GENERICTSN";
        public string TerminalSerialNumber
        {
            get { return _terminalSerialNumber;  }
            set { if (!string.IsNullOrWhiteSpace(value)) { _terminalSerialNumber = value.Trim(); } }
        }
        public TransactionCodes TransactionCode { get; set; }
        /// <summary>
        /// Each read rebuilds the XML from the current property values; each write parses and
        /// merges into this object.
        /// </summary>
        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Payment Specific Fields
        /// </summary>
        public string Payment { get; set; }
        /// <summary>
        /// Amounts are kept as strings and copied into the XML unchanged; GetXml writes "0" for a
        /// null or empty value.
        /// </summary>
        public string Tip { get; set; }
        public string SurCharge { get; set; }
        public string CashBack { get; set; }
        /// <summary>
        /// Holds a card name, such as "VISA", which ParseCardType turns into a numeric code when
        /// the request is written.
        /// </summary>
        public string CardType { get; set; }
        public string Account { get; set; }
        public string ExpDate { get; set; }

        /// <summary>
        /// An empty Payment is what keeps GetXml from adding a Payment element, so it must start as
        /// "" and not null.
        /// </summary>
        public IngenicoPATType1POSRequestResponse()
        {
            CheckAmount = "0";
            CheckNumber = String.Empty;
            Checks = new List<ExternalCheck>();
            TerminalSerialNumber = "GENERICTSN";
            ErrorCode = String.Empty;
            ResponseRequired = false;
            Result = String.Empty;
            ResultText = String.Empty;
            ServerNumber = String.Empty;
            TableNumber = String.Empty;
            Tables = new List<ExternalTable>();
            TransactionCode = TransactionCodes.Undefined;

            Payment = "";
            Tip = "0";
            SurCharge = "0";
            CashBack = "0";
            CardType = "0";
            Account = "";
            ExpDate = "";
        }

        /// <summary>
        /// Chaining to this() puts the defaults in place before LoadXml overwrites only the values
        /// present in the response.
        /// </summary>
        public IngenicoPATType1POSRequestResponse(string xml) : this() {
            XML = xml;
        }

        /// <summary>
        /// Builds the request one attribute at a time, substituting "0" for any empty server,
        /// table, check or amount value.
        /// </summary>
        internal string GetXml()
        {
            XmlDocument xmlDoc = new XmlDocument();

            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODEREQUEST));
            xmlDoc[__XMLROOTNODEREQUEST].AppendChild(xmlDoc.CreateElement("Ident"));

            XmlAttribute atr = xmlDoc.CreateAttribute("id");
            // The Ident id is fixed at "8" for every request.
            atr.Value = "8";
            xmlDoc[__XMLROOTNODEREQUEST]["Ident"].Attributes.Append(atr);

            atr = xmlDoc.CreateAttribute("termserialno");
            atr.Value = this.TerminalSerialNumber;
            xmlDoc[__XMLROOTNODEREQUEST]["Ident"].Attributes.Append(atr);

            atr = xmlDoc.CreateAttribute("ttype");
            // The ttype depends only on Payment: "12.50" gives 46 and "" gives 45. A null Payment
            // also counts as not equal to "" and gives 46.
            if (Payment != "")
            {
                atr.Value = "46";
            }
            else
            {
                atr.Value = "45";
            }
            xmlDoc[__XMLROOTNODEREQUEST]["Ident"].Attributes.Append(atr);

            xmlDoc[__XMLROOTNODEREQUEST].AppendChild(xmlDoc.CreateElement("POSDefaultInfo"));

            atr = xmlDoc.CreateAttribute("server");
            // Without a server number, for example, the attribute is written as server="0" rather
            // than left empty.
            atr.Value = string.IsNullOrEmpty(this.ServerNumber) ? "0" : this.ServerNumber;
            xmlDoc[__XMLROOTNODEREQUEST]["POSDefaultInfo"].Attributes.Append(atr);

            atr = xmlDoc.CreateAttribute("table");
            atr.Value = string.IsNullOrEmpty(this.TableNumber) ? "0" : this.TableNumber;
            xmlDoc[__XMLROOTNODEREQUEST]["POSDefaultInfo"].Attributes.Append(atr);

            atr = xmlDoc.CreateAttribute("check");
            atr.Value = string.IsNullOrEmpty(this.CheckNumber) ? "0" : this.CheckNumber;
            xmlDoc[__XMLROOTNODEREQUEST]["POSDefaultInfo"].Attributes.Append(atr);

            // This uses the same test as ttype, so a 46 request always carries a Payment element
            // and a 45 request never does.
            if (Payment != "")
            {
                xmlDoc[__XMLROOTNODEREQUEST].AppendChild(xmlDoc.CreateElement("Payment"));

                atr = xmlDoc.CreateAttribute("pamt");
                // The empty check matters here only for a null Payment, which is written as "0".
                atr.Value = string.IsNullOrEmpty(this.Payment) ? "0" : this.Payment;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("tamt");
                atr.Value = string.IsNullOrEmpty(this.Tip) ? "0" : this.Tip;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("cback");
                atr.Value = string.IsNullOrEmpty(this.CashBack) ? "0" : this.CashBack;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("schrg");
                atr.Value = string.IsNullOrEmpty(this.SurCharge) ? "0" : this.SurCharge;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("cardType");
                // Case-insensitive card name lookup: "visa" becomes "2", and an unknown or empty
                // name becomes "7".
                atr.Value = ParseCardType(this.CardType);
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("acct");
                atr.Value = string.IsNullOrEmpty(this.Account) ? "0" : this.Account;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("exp");
                atr.Value = string.IsNullOrEmpty(this.ExpDate) ? "0" : this.ExpDate;
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);

                atr = xmlDoc.CreateAttribute("edc");
                // The edc attribute is always "1".
                atr.Value = "1";
                xmlDoc[__XMLROOTNODEREQUEST]["Payment"].Attributes.Append(atr);
            }

            // No XML declaration was added, so the string begins directly with the POSRequest
            // element.
            return xmlDoc.InnerXml;
        }

        /// <summary>
        /// Any parse error is rethrown, leaving fields already read in place. A document whose
        /// root is not POSResponse changes nothing.
        /// </summary>
        internal void LoadXml(string xml)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // Malformed text throws XmlException at this point, before any field changes.
                xmlDoc.InnerXml = xml;

                // Response XML Root Node Name
                if (xmlDoc[__XMLROOTNODERESPONSE] != null)
                {
                    // Each child of Checks is read as one check; an absent or empty Checks element
                    // skips straight to the header attributes.
                    if (xmlDoc[__XMLROOTNODERESPONSE]["Checks"] != null && xmlDoc[__XMLROOTNODERESPONSE]["Checks"].ChildNodes.Count > 0)
                    {
                        foreach (XmlNode nodeCheck in xmlDoc[__XMLROOTNODERESPONSE]["Checks"].ChildNodes)
                        {
                            ExternalCheck externalCheck = new ExternalCheck();

                            // The amount also overwrites CheckAmount, so after the loop it holds
                            // the last check that had one. For checks 101 at 10.00 and then 102 at
                            // 5.00, CheckAmount ends as "5.00".
                            if (nodeCheck.Attributes["amt"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["amt"].Value))
                            {
                                externalCheck.Balance = nodeCheck.Attributes["amt"].Value;
                                this.CheckAmount = nodeCheck.Attributes["amt"].Value;
                            }

                            // The tax attribute is optional and is tested for presence before its
                            // value is read.
                            if (nodeCheck.Attributes["tax"] != null && nodeCheck.Attributes["tax"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["tax"].Value))
                            {
                                externalCheck.Tax = nodeCheck.Attributes["tax"].Value;
                            }

                            // Like CheckAmount, CheckNumber ends up holding the last non-blank
                            // chkno in the list.
                            if (nodeCheck.Attributes["chkno"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["chkno"].Value))
                            {
                                externalCheck.CheckNumber = nodeCheck.Attributes["chkno"].Value;
                                this.CheckNumber = nodeCheck.Attributes["chkno"].Value;
                            }

                            if (nodeCheck.Attributes["chkname"] != null && nodeCheck.Attributes["chkname"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["chkname"].Value))
                            {
                                externalCheck.CheckName = nodeCheck.Attributes["chkname"].Value;
                            }

                            // A blank table number is stored as "0" so that Table is never empty.
                            if (nodeCheck.Attributes["tableno"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["tableno"].Value))
                            {
                                externalCheck.Table = nodeCheck.Attributes["tableno"].Value;
                            }
                            else
                            {
                                externalCheck.Table = "0";
                            }

                            // The table name is optional and stays empty when it is absent.
                            if (nodeCheck.Attributes["tablename"] != null && nodeCheck.Attributes["tablename"].Value != null && !String.IsNullOrWhiteSpace(nodeCheck.Attributes["tablename"].Value))
                            {
                                externalCheck.TableName = nodeCheck.Attributes["tablename"].Value;
                            }

                            // Only checks with a number are kept. A check with a blank chkno is
                            // dropped, even though its amount may already have changed
                            // CheckAmount.
                            if (!String.IsNullOrWhiteSpace(externalCheck.CheckNumber))
                            {
                                this.Checks.Add(externalCheck);
                            }
                        }
                    }

                    // The value goes through the property setter, so it is trimmed before it is
                    // stored.
                    if (xmlDoc[__XMLROOTNODERESPONSE]["Ident"].Attributes["termserialno"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODERESPONSE]["Ident"].Attributes["termserialno"].Value))
                    {
                        this.TerminalSerialNumber = xmlDoc[__XMLROOTNODERESPONSE]["Ident"].Attributes["termserialno"].Value;
                    }

                    // The result code stays a string; it is not converted to ResultCodes here.
                    if (xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["res"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["res"].Value))
                    {
                        this.Result = xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["res"].Value;
                    }

                    if (xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["rtext"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["rtext"].Value))
                    {
                        this.ResultText = xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["rtext"].Value;
                    }

                    // Only the server is copied back from POSDefaultInfo; the table and check
                    // attributes of the response are not read.
                    if (xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["server"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["server"].Value))
                    {
                        this.ServerNumber = xmlDoc[__XMLROOTNODERESPONSE]["POSDefaultInfo"].Attributes["server"].Value;
                    }

                    // Every loaded response resets TransactionCode, whatever it was set to before
                    // the load.
                    this.TransactionCode = TransactionCodes.Undefined;                  
                    
                }

            }

            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Matching ignores case through ToUpper. Null, empty and unlisted names all give "7", and
        /// three gift card names share "9".
        /// </summary>
        private string ParseCardType(string strCardType)
        {
            string ret = "7";
            if (!string.IsNullOrEmpty(strCardType))
            {
                switch (strCardType.ToUpper())
                {
                    case "DEBIT":
                        ret = "0";
                        break;
                    case "M/C":
                        ret = "1";
                        break;
                    case "VISA":
                        ret = "2";
                        break;
                    case "DINERS":
                        ret = "3";
                        break;
                    case "DISCOVER":
                        ret = "4";
                        break;
                    case "AMEX":
                        ret = "5";
                        break;
                    case "JCB":
                        ret = "6";
                        break;
                    case "CASH":
                        ret = "8";
                        break;
                    case "GIFT":
                    case "PTREEGC":
                    case "GIVEXGC":
                        ret = "9";
                        break;
                    default:
                        ret = "7";
                        break;
                }
            }
            return ret;
        }

        /// <summary>
        /// Numeric result codes. Result stays a string in this class and this enum is not applied
        /// to it here.
        /// </summary>
        public enum ResultCodes
        {
            SUCCESS = 0,
            ERROR_CHECKNOTFOUND = 10,
            ERROR_CHECKSETTLED = 11,
            ERROR_CHECKNOTASSIGNEDTOSERVER = 12,
            ERROR_SERVERNOTFOUND = 30,
            ERROR_NOCHECKSFORSERVER = 31,
            ERROR_NOTABLESFORSERVER = 31,
            ERROR_TABLENOTFOUND = 40,
            ERROR_NOCHECKSFORTABLE = 41,
            ERROR_TABLENOTASSIGNEDTOSERVER = 42
        }

        /// <summary>
        /// The request code is not written by GetXml and is reset to Undefined by LoadXml. No
        /// member uses the value 4.
        /// </summary>
        public enum TransactionCodes
        {
            Undefined = 0,
            ChecksByCheckNo = 1,
            ChecksByServerNo = 2,
            ChecksByTable = 3,
            TablesByCashier = 5
        }

        /// <summary>
        /// Every field is a string that starts empty, so unset values serialize or compare as ""
        /// and not null.
        /// </summary>
        public class ExternalCheck
        {
            public string Balance = String.Empty;
            public string CheckNumber = String.Empty;
            public string CheckName = String.Empty;
            public string Table = String.Empty;
            public string TableName = String.Empty;
            public string Tax = String.Empty;

        }

        /// <summary>
        /// The constructor creates Checks, so the list is never null on a newly built table.
        /// </summary>
        public class ExternalTable
        {
            public string Balance = String.Empty;
            public int NumberOfChecks = 0;
            public string TableNumber = String.Empty;

            public List<ExternalCheck> Checks { get; set; }

            public ExternalTable()
            {
                Checks = new List<ExternalCheck>();
            }
        }
    }
}
