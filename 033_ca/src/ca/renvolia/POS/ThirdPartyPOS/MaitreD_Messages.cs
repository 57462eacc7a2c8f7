/*
 * Builds and reads the XML files that pass through the Maitre'D file drop. MaitreD_Request turns
 * its fields into a MaitreD document through its read-only Xml property. MaitreD_Response fills
 * its fields when answer XML is assigned to its write-only Xml property. Numbers and amounts are
 * written and parsed with the invariant culture, so a comma-decimal locale does not change them.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// A request file for the Maitre'D file-drop interface (RPTTnnnnnn.xml): the transaction code,
    /// the device, check, table and waiter, and for a payment its amounts.
    /// </summary>
    class MaitreD_Request
    {
        /// <summary>
        /// Member names are sent as text with ToString and read back case-insensitively, so
        /// renaming a member changes what goes over the wire.
        /// </summary>
        internal enum REQUESTTYPES
        {
            InvoiceByTable,
            Payment,
            InvoiceRelease
        }

        internal class PaymentDetail
        {
            public string CardLanguage;
            public string CardType;
            public decimal PaymentAmount;
            public int PaymentNumber;
            public decimal TipsAmount;
        }

        public REQUESTTYPES TransactionCode;
        public string DeviceID;
        public string InvoiceNumber;
        public string TableNumber;
        public string WaiterNumber;
        /// <summary>
        /// Created up front so the Xml getter never dereferences null; requests that are not
        /// payments leave it unused.
        /// </summary>
        public PaymentDetail Payment = new PaymentDetail();

        public string Xml
        {
            get
            {
                XmlDocument doc = new XmlDocument();
                XmlElement root = doc.CreateElement("MaitreD");
                doc.AppendChild(root);
                root.AppendChild(doc.CreateElement("TransactionCode")).InnerText = TransactionCode.ToString();
                // A null field becomes an empty element rather than being left out, so every
                // element is present in every request.
                root.AppendChild(doc.CreateElement("DeviceID")).InnerText = DeviceID ?? string.Empty;
                root.AppendChild(doc.CreateElement("InvoiceNumber")).InnerText = InvoiceNumber ?? string.Empty;
                root.AppendChild(doc.CreateElement("TableNumber")).InnerText = TableNumber ?? string.Empty;
                root.AppendChild(doc.CreateElement("WaiterNumber")).InnerText = WaiterNumber ?? string.Empty;
                // The Payment block is written only for payment requests; lookups and releases
                // carry just the five header elements.
                if (TransactionCode == REQUESTTYPES.Payment)
                {
                    XmlElement payment = (XmlElement)root.AppendChild(doc.CreateElement("Payment"));
                    payment.AppendChild(doc.CreateElement("PaymentNumber")).InnerText = Payment.PaymentNumber.ToString(CultureInfo.InvariantCulture);
                    payment.AppendChild(doc.CreateElement("CardType")).InnerText = Payment.CardType ?? string.Empty;
                    payment.AppendChild(doc.CreateElement("CardLanguage")).InnerText = Payment.CardLanguage ?? string.Empty;
                    // The "0.00" format gives two decimals, for example 12.5 is written as
                    // "12.50".
                    payment.AppendChild(doc.CreateElement("PaymentAmount")).InnerText = Payment.PaymentAmount.ToString("0.00", CultureInfo.InvariantCulture);
                    payment.AppendChild(doc.CreateElement("TipsAmount")).InnerText = Payment.TipsAmount.ToString("0.00", CultureInfo.InvariantCulture);
                }
                // No XML declaration is added, so the string starts directly with the MaitreD
                // element.
                return doc.OuterXml;
            }
        }
    }

    /// <summary>One open invoice that the POS lists in an answer file.</summary>
    class MaitreD_Invoice
    {
        public string InvoiceNumber;
        public string TableNumber;
        public decimal InvoiceAmount;
        public decimal InvoiceTaxesAmount;
    }

    /// <summary>
    /// An answer file of the Maitre'D interface (APTTnnnnnn.xml): the transaction code it answers,
    /// an error code (0 = success) and text, and the invoices found.
    /// </summary>
    class MaitreD_Response
    {
        public MaitreD_Request.REQUESTTYPES TransactionCode;
        public int ErrorCode;
        public string Error = string.Empty;
        public List<MaitreD_Invoice> Invoices = new List<MaitreD_Invoice>();

        public string Xml
        {
            set
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(value);
                XmlElement root = doc.DocumentElement;
                // TransactionCode is required. If it is missing, reading InnerText throws; an
                // unknown name makes Enum.Parse throw. Case does not matter, so "payment" gives
                // Payment.
                TransactionCode = (MaitreD_Request.REQUESTTYPES)Enum.Parse(typeof(MaitreD_Request.REQUESTTYPES), root["TransactionCode"].InnerText, true);
                // A missing ErrorCode element counts as 0, which means success.
                ErrorCode = root["ErrorCode"] == null ? 0 : int.Parse(root["ErrorCode"].InnerText, CultureInfo.InvariantCulture);
                Error = root["Error"] == null ? string.Empty : root["Error"].InnerText;
                // Cleared first so that reusing the object does not keep invoices from an earlier
                // answer.
                Invoices.Clear();
                // GetElementsByTagName searches every descendant, so Invoice elements at any depth
                // are collected in document order. InvoiceNumber, TableNumber and InvoiceAmount
                // are required, while a missing InvoiceTaxesAmount becomes 0.
                foreach (XmlElement invoice in root.GetElementsByTagName("Invoice"))
                {
                    Invoices.Add(new MaitreD_Invoice
                    {
                        InvoiceNumber = invoice["InvoiceNumber"].InnerText,
                        TableNumber = invoice["TableNumber"].InnerText,
                        InvoiceAmount = decimal.Parse(invoice["InvoiceAmount"].InnerText, CultureInfo.InvariantCulture),
                        InvoiceTaxesAmount = invoice["InvoiceTaxesAmount"] == null ? 0 : decimal.Parse(invoice["InvoiceTaxesAmount"].InnerText, CultureInfo.InvariantCulture)
                    });
                }
            }
        }
    }
}
