/*
 * Holds the data of a card payment request and converts it to and from XML under a TRANS root
 * element. The parameterless constructor fills every member with an empty or fixed default, and
 * the string constructor then loads XML over those defaults. The XML property's getter builds the
 * XML through GetXml and its setter reads it through LoadXml. LoadXml copies an element's text
 * into its member only when that element is present and not blank, so anything it does not find
 * keeps its earlier value. PayLTransId and TransactionDateTime are not written to or read from the
 * XML, so they live only in memory.
 */
using System;
using System.Xml;

namespace BeldeTra
{
    public class CrDbRequest
    {
        /// <summary>
        /// Name of the root element that GetXml creates and LoadXml requires; XML with any other
        /// root is ignored by LoadXml.
        /// </summary>
        public const string __XMLROOTNODENAME = "TRANS";
        public string ActionType = string.Empty;           // Contains Gateway Transaction Type like ChargeCardUnauthenticated, RefundCardNotRefd
        /// <summary>
        /// Must stay a plain field, because LoadXml passes it by out to Boolean.TryParse, and a
        /// property cannot be passed that way.
        /// </summary>
        public bool AllowSplit = true;
        public double Amount = 0;
        public string CardExpirationDate { get; set; } // CCExpires	CardExpirationDate
        public string CardNumber { get; set; }
        /// <summary>
        /// Carried in the XML as REQ_TRANS_ID rather than under a name of its own.
        /// </summary>
        public string CheckNumber { get; set; }            // Restaurant Check Number From POS
        public string GPRSId { get; set; }
        public string IPAddress { get; set; }
        public bool IsTablePayInitiated { get; set; }
        public string Location { get; set; }
        /// <summary>
        /// Has no XML element, so a request built from XML always leaves this empty.
        /// </summary>
        public string PayLTransId { get; set; }
        public string Register { get; set; }
        public string RequestType { get; set; }
        /// <summary>
        /// Serialized under the CASHIER element.
        /// </summary>
        public string ServerNumber { get; set; }           // Cashier
        public int SplitNumber { get; set; }
        public string TerminalId { get; set; }
        public string TableNumber { get; set; }
        public Guid TablePayTransactionToken { get; set; }
        /// <summary>
        /// Not part of the XML, so an object loaded from XML holds the local time at which it was
        /// constructed.
        /// </summary>
        public DateTime TransactionDateTime { get; set; }
        public string CardType { get; set; }
        /// <summary>
        /// Strings start empty rather than null, and CardType starts as "CARD", so GetXml always
        /// has a value for every element it writes.
        /// </summary>
        public CrDbRequest()
        {
            ActionType = string.Empty;
            AllowSplit = true;
            Amount = 0;
            CardExpirationDate = string.Empty;
            CardNumber = string.Empty;
            CheckNumber = string.Empty;
            GPRSId = string.Empty;
            IPAddress = string.Empty;
            IsTablePayInitiated = false;
            Location = string.Empty;
            PayLTransId = string.Empty;
            Register = string.Empty;
            RequestType = string.Empty;
            ServerNumber = string.Empty;
            SplitNumber = 0;
            TablePayTransactionToken = Guid.Empty;
            TerminalId = string.Empty;
            TableNumber = string.Empty;
            TransactionDateTime = DateTime.Now;
            CardType = "CARD";
        }

        /// <summary>
        /// Runs the parameterless constructor first, so any element missing from the XML keeps its
        /// default.
        /// </summary>
        public CrDbRequest(string xml): this()
        {
            this.XML = xml;
        }

        /// <summary>
        /// Each read builds a new string from the current values. A write does not reset members
        /// first, so values from earlier loads survive wherever the new XML lacks an element or
        /// leaves it blank.
        /// </summary>
        public string XML
        {
            get
            {
                return this.GetXml();
            }
            set
            {
                this.LoadXml(value);
            }
        }
        internal String GetXml()
        {

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            // Creates an element owned by xmlDoc but not yet attached to it; each call site below
            // appends the element under the root.
            Func<String, String, XmlNode> createNodeAndSetValue = (String nodeName, String value) =>
            {
                XmlNode am = xmlDoc.CreateElement(nodeName);
                am.InnerText = value; ;
                return am;
            };

            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("ACTION_TYPE", this.ActionType));
            // Lowercased, so the text is "true" or "false".
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("ALLOWSPLIT", this.AllowSplit.ToString().ToLower()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("AMOUNT", this.Amount.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("GPRS_ID", this.GPRSId));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("IP_Address", this.IPAddress));
            // Written as "True" or "False" without lowering; this still round-trips, because
            // Convert.ToBoolean in LoadXml ignores case.
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("IS_TABLE_PAY_INITIATED", this.IsTablePayInitiated.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("Location", this.Location));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("Register", this.Register));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("REQ_TRANS_ID", this.CheckNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("REQUEST_TYPE", this.RequestType));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("CASHIER", this.ServerNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("SPLITNUMBER", this.SplitNumber.ToString()));
            // Guid.ToString writes the hyphenated 36-character form, which new Guid(string) in
            // LoadXml accepts.
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("TABLE_PAY_TRANSACTION_TOKEN", this.TablePayTransactionToken.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("TERMINAL_NO", this.TerminalId.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("TABLE_NO", this.TableNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("CARDNUMBER", this.CardNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("CARDEXPIRATIONDATE", this.CardExpirationDate));
            xmlDoc[__XMLROOTNODENAME].AppendChild(createNodeAndSetValue("CARDTYPE", this.CardType));

            // No XML declaration was added, so the result starts directly with <TRANS>.
            return xmlDoc.InnerXml;
        }

        internal void LoadXml(String xml)
        {
            // Any failure while loading is passed on to the caller, and the fields already read
            // before the failing one keep their new values, so a bad AMOUNT or token leaves the
            // object half loaded and it should not be used after the exception.
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver, external resources that a DTD in the input refers to are not
                // fetched during parsing.
                xmlDoc.XmlResolver = null;
                // Assigning InnerXml parses the text, and malformed XML throws XmlException here
                // before any member changes.
                xmlDoc.InnerXml = xml;
                // A missing TRANS root returns with the object untouched and raises no error.
                if (xmlDoc[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                // Each block uses the same rule: the indexer returns the first child element with
                // that exact, case-sensitive name, so a duplicate element is ignored and an
                // element that is empty or only whitespace leaves the member as it was.
                if (xmlDoc[__XMLROOTNODENAME]["ACTION_TYPE"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["ACTION_TYPE"].InnerText))
                {
                    this.ActionType = xmlDoc[__XMLROOTNODENAME]["ACTION_TYPE"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["ALLOWSPLIT"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["ALLOWSPLIT"].InnerText))
                {
                    // On text that does not parse, TryParse sets AllowSplit to false, so "yes"
                    // turns the default true into false instead of leaving it alone.
                    Boolean.TryParse(xmlDoc[__XMLROOTNODENAME]["ALLOWSPLIT"].InnerText.ToLower(), out this.AllowSplit);
                }
                if (xmlDoc[__XMLROOTNODENAME]["AMOUNT"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["AMOUNT"].InnerText))
                {
                    // Non-numeric text throws FormatException.
                    this.Amount = Convert.ToDouble(xmlDoc[__XMLROOTNODENAME]["AMOUNT"].InnerText);
                }
                if (xmlDoc[__XMLROOTNODENAME]["GPRS_ID"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["GPRS_ID"].InnerText))
                {
                    this.GPRSId = xmlDoc[__XMLROOTNODENAME]["GPRS_ID"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["IS_TABLE_PAY_INITIATED"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["IS_TABLE_PAY_INITIATED"].InnerText))
                {
                    // Accepts only "true" or "false" in any case; "1" throws FormatException.
                    this.IsTablePayInitiated = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME]["IS_TABLE_PAY_INITIATED"].InnerText);
                }
                if (xmlDoc[__XMLROOTNODENAME]["IP_Address"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["IP_Address"].InnerText))
                {
                    this.IPAddress = xmlDoc[__XMLROOTNODENAME]["IP_Address"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["Location"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Location"].InnerText))
                {
                    this.Location = xmlDoc[__XMLROOTNODENAME]["Location"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["Register"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Register"].InnerText))
                {
                    this.Register = xmlDoc[__XMLROOTNODENAME]["Register"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["REQ_TRANS_ID"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["REQ_TRANS_ID"].InnerText))
                {
                    this.CheckNumber = xmlDoc[__XMLROOTNODENAME]["REQ_TRANS_ID"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["REQUEST_TYPE"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["REQUEST_TYPE"].InnerText))
                {
                    this.RequestType = xmlDoc[__XMLROOTNODENAME]["REQUEST_TYPE"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["CASHIER"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["CASHIER"].InnerText))
                {
                    this.ServerNumber = xmlDoc[__XMLROOTNODENAME]["CASHIER"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["SPLITNUMBER"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["SPLITNUMBER"].InnerText))
                {
                    // "2" gives 2, "2.0" throws FormatException, and a value beyond the int range
                    // throws OverflowException.
                    this.SplitNumber = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME]["SPLITNUMBER"].InnerText);
                }
                if (xmlDoc[__XMLROOTNODENAME]["TABLE_PAY_TRANSACTION_TOKEN"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TABLE_PAY_TRANSACTION_TOKEN"].InnerText))
                {
                    // Text that is not a valid GUID throws FormatException.
                    this.TablePayTransactionToken = new Guid(xmlDoc[__XMLROOTNODENAME]["TABLE_PAY_TRANSACTION_TOKEN"].InnerText);
                }
                if (xmlDoc[__XMLROOTNODENAME]["TERMINAL_NO"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TERMINAL_NO"].InnerText))
                {
                    this.TerminalId = xmlDoc[__XMLROOTNODENAME]["TERMINAL_NO"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["TABLE_NO"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TABLE_NO"].InnerText))
                {
                    this.TableNumber = xmlDoc[__XMLROOTNODENAME]["TABLE_NO"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["CARDNUMBER"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["CARDNUMBER"].InnerText))
                {
                    this.CardNumber = xmlDoc[__XMLROOTNODENAME]["CARDNUMBER"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["CARDEXPIRATIONDATE"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["CARDEXPIRATIONDATE"].InnerText))
                {
                    // Stored exactly as given; the date format is not checked.
                    this.CardExpirationDate = xmlDoc[__XMLROOTNODENAME]["CARDEXPIRATIONDATE"].InnerText;
                }
                if (xmlDoc[__XMLROOTNODENAME]["CARDTYPE"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["CARDTYPE"].InnerText))
                {
                    // A blank or missing CARDTYPE leaves the existing value, which is "CARD" on a
                    // newly constructed object.
                    this.CardType = xmlDoc[__XMLROOTNODENAME]["CARDTYPE"].InnerText;
                }
            }
            catch(Exception)
            {
                // The bare throw passes the original exception on with its stack trace intact.
                throw;
            }
        }

    }
}
