/*
 * Holds one voucher's fields and converts them to and from a flat XML element named VOUCHER
 * through the Xml property. Reading Xml calls GetXmlData, which writes one uppercase child element
 * for each property that holds a non-default value. Writing Xml calls LoadXmlData, which copies
 * back only the elements that are present and parseable. The backing fields at the end of the
 * class supply the defaults that decide what counts as unset, so changing a default changes what
 * gets serialized. Loading never clears a field, so assigning Xml merges into the current values
 * rather than replacing them.
 */
using System;
using System.Web;
using System.Xml;

namespace ca.renvolia.TaxiPayCore.Accounting {
    public class Voucher {

        /// <summary>
        /// Name of the root element that is both written and required on load; VoucherList passes
        /// each of its children through this class, so a child under any other name yields no data.
        /// </summary>
        public const string __XMLROOTNODENAME = "VOUCHER";


        /// <summary>
        /// Voucher amount
        /// </summary>
        public int Amount {
            // Only values above zero are written to XML, so a zero or negative amount is dropped
            // on serialization.
            get { return _amount; }
            set { _amount = value; }
        }

        /// <summary>
        /// Company identifier
        /// </summary>
        public string CompanyId {
            get { return _companyId; }
            set { _companyId = value; }
        }

        /// <summary>
        /// Company name
        /// </summary>
        public string CompanyName {
            get { return _companyName; }
            set { _companyName = value; }
        }

        /// <summary>
        /// Driver identifier
        /// </summary>
        public string DriverId {
            get { return _driverId; }
            set { _driverId = value; }
        }

        /// <summary>
        /// Passenger drop-off address
        /// </summary>
        public string DropoffAddress {
            get { return _dropoffAddress; }
            set { _dropoffAddress = value; }
        }

        /// <summary>
        /// Fleet identifier
        /// </summary>
        public string FleetId {
            get { return _fleetId; }
            set { _fleetId = value; }
        }

        /// <summary>
        /// Invoice date
        /// </summary>
        public DateTime InvoiceDate {
            // DateTime.MinValue, the field's default, marks the date as unset and keeps it out of
            // the XML.
            get { return _invoiceDate; }
            set { _invoiceDate = value; }
        }

        /// <summary>
        /// Invoice identifier
        /// </summary>
        public int InvoiceId {
            // Written whenever it is non-zero, so unlike Amount and PayoutId a negative id is
            // kept.
            get { return _invoiceId; }
            set { _invoiceId = value; }
        }

        /// <summary>
        /// Meter amount
        /// </summary>
        public int MeterAmount {
            get { return _meterAmount; }
            set { _meterAmount = value; }
        }

        /// <summary>
        /// Voucher number
        /// </summary>
        public string Number {
            get { return _number; }
            set { _number = value; }
        }

        /// <summary>
        /// Passenger name
        /// </summary>
        public string PassengerName {
            get { return _passengerName; }
            set { _passengerName = value; }
        }

        /// <summary>
        /// Passenger phone number
        /// </summary>
        public string PassengerPhone {
            get { return _passengerPhone; }
            set { _passengerPhone = value; }
        }

        /// <summary>
        /// Passenger pick-up address
        /// </summary>
        public string PickupAddress {
            get { return _pickupAddress; }
            set { _pickupAddress = value; }
        }

        /// <summary>
        /// Renvolia transaction identifier
        /// </summary>
        public string RenvoliaTransId {
            get { return _renvoliaTransId; }
            set { _renvoliaTransId = value; }
        }

        /// <summary>
        /// Payout identifier
        /// </summary>
        public int PayoutId {
            get { return _payoutId; }
            set { _payoutId = value; }
        }

        /// <summary>
        /// Taxi plate identifier
        /// </summary>
        public string PlateId {
            get { return _plateId; }
            set { _plateId = value; }
        }

        /// <summary>
        /// Trip date
        /// </summary>
        public DateTime TripDate {
            get { return _tripDate; }
            set { _tripDate = value; }
        }


		/// <summary>
		/// Voucher as Xml
		/// </summary>
		public string Xml {
			get {
				// Builds a fresh string on every read with nothing cached, so later property
				// changes show up on the next read.
				return GetXmlData();
			}
			set {
				// Merges into this instance: fields missing from the given XML keep their current
				// values, and malformed input is ignored without an exception.
				LoadXmlData(value);
			}
		}



        /// <summary>
        /// Creates a document whose only element is the VOUCHER root, then appends children in a
        /// fixed order and returns InnerXml, which carries no XML declaration. For example, a fresh
        /// voucher with Amount 0 and Number "A1" yields NUMBER and TRIPDATE children but no AMOUNT
        /// child.
        /// </summary>
        private string GetXmlData() {

            XmlDocument xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
            XmlNode root = xml[__XMLROOTNODENAME];


            // Appends an element named by the uppercased property name, then finds it again by
            // that name; each name is added only once, so the lookup returns the element just
            // added. These names must match the uppercase names LoadXmlData reads.
            Action<string, object> createAndSetElement = delegate (string name, object value) {
                root.AppendChild(xml.CreateElement(name.ToUpper()));
                if (value is DateTime) {
                    // Dates are written with this fixed pattern, including the culture's AM/PM
                    // designator, and LoadXmlData reads them back with DateTime.TryParse.
                    root[name.ToUpper()].InnerText = ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss tt");
                } else {
                    // Integers and strings use their own ToString; InnerText escapes markup
                    // characters such as < in an address, and reading InnerText on load returns
                    // the original text.
                    root[name.ToUpper()].InnerText = value.ToString();
                }
            };

            if (Amount > 0)
                createAndSetElement("Amount", Amount);

            // Strings that are null, empty or only whitespace count as unset and are omitted.
            if (!String.IsNullOrWhiteSpace(CompanyId))
                createAndSetElement("CompanyId", CompanyId);

            if (!String.IsNullOrWhiteSpace(CompanyName))
                createAndSetElement("CompanyName", CompanyName);

            if (!String.IsNullOrWhiteSpace(DriverId))
                createAndSetElement("DriverId", DriverId);

            if (!String.IsNullOrWhiteSpace(DropoffAddress))
                createAndSetElement("DropoffAddress", DropoffAddress);

            if (!String.IsNullOrWhiteSpace(FleetId))
                createAndSetElement("FleetId", FleetId);

            if (InvoiceDate != DateTime.MinValue)
                createAndSetElement("InvoiceDate", InvoiceDate);

            if (InvoiceId != 0)
                createAndSetElement("InvoiceId", InvoiceId);

            if (MeterAmount != 0)
                createAndSetElement("MeterAmount", MeterAmount);

            if (!String.IsNullOrWhiteSpace(Number))
                createAndSetElement("Number", Number);

            if (!String.IsNullOrWhiteSpace(PassengerName))
                createAndSetElement("PassengerName", PassengerName);

            if (!String.IsNullOrWhiteSpace(PassengerPhone))
                createAndSetElement("PassengerPhone", PassengerPhone);

            if (!String.IsNullOrWhiteSpace(PickupAddress))
                createAndSetElement("PickupAddress", PickupAddress);

            if (!String.IsNullOrWhiteSpace(RenvoliaTransId))
                createAndSetElement("RenvoliaTransId", RenvoliaTransId);

            if (PayoutId > 0)
                createAndSetElement("PayoutId", PayoutId);

            if (!String.IsNullOrWhiteSpace(PlateId))
                createAndSetElement("PlateId", PlateId);

            if (TripDate != DateTime.MinValue)
                createAndSetElement("TripDate", TripDate);

            // This is just the root element's markup, which VoucherList concatenates inside its
            // own root.
            return xml.InnerXml;
        }

        /// <summary>
        /// Parses the string, then for each known uppercase element that exists copies its text
        /// into the matching property. Numeric and date elements go through TryParse, so an
        /// unparseable value leaves the property as it was instead of failing.
        /// </summary>
        private void LoadXmlData(string xmlData) {
            try {
                XmlDocument xml = new XmlDocument();
                // Assigning InnerXml parses the text; malformed XML throws here and is caught
                // below before any property has been touched.
                xml.InnerXml = xmlData;

                // A document whose root has another name, such as VOUCHERS, is ignored with no
                // change.
                if (xml[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xml[__XMLROOTNODENAME];

                if (root["AMOUNT"] != null) {
                    // Only a successful parse assigns, so "abc" or a value beyond the int range
                    // leaves Amount as it was; a parsed 0 or negative value is assigned even
                    // though GetXmlData would not write it.
                    int amount = 0;
                    if (int.TryParse(root["AMOUNT"].InnerText, out amount))
                        Amount = amount;
                }
                if (root["COMPANYID"] != null) {
                    // String elements are taken verbatim, and an empty element sets the property
                    // to an empty string.
                    CompanyId = root["COMPANYID"].InnerText;
                }
                if (root["COMPANYNAME"] != null) {
                    CompanyName = root["COMPANYNAME"].InnerText;
                }
                if (root["DRIVERID"] != null) {
                    DriverId = root["DRIVERID"].InnerText;
                }
                if (root["DROPOFFADDRESS"] != null) {
                    DropoffAddress = root["DROPOFFADDRESS"].InnerText;
                }
                if (root["FLEETID"] != null) {
                    FleetId = root["FLEETID"].InnerText;
                }
                if (root["INVOICEDATE"] != null) {
                    DateTime invoiceDate = DateTime.MinValue;
                    if (DateTime.TryParse(root["INVOICEDATE"].InnerText, out invoiceDate))
                        InvoiceDate = invoiceDate;
                }
                if (root["INVOICEID"] != null) {
                    int invoiceId = 0;
                    if (int.TryParse(root["INVOICEID"].InnerText, out invoiceId))
                        InvoiceId = invoiceId;
                }
                if (root["METERAMOUNT"] != null) {
                    int meterAmount = 0;
                    if (int.TryParse(root["METERAMOUNT"].InnerText, out meterAmount))
                        MeterAmount = meterAmount;
                }
                if (root["NUMBER"] != null) {
                    Number = root["NUMBER"].InnerText;
                }
                if (root["PASSENGERNAME"] != null) {
                    PassengerName = root["PASSENGERNAME"].InnerText;
                }
                if (root["PASSENGERPHONE"] != null) {
                    PassengerPhone = root["PASSENGERPHONE"].InnerText;
                }
                if (root["PICKUPADDRESS"] != null) {
                    PickupAddress = root["PICKUPADDRESS"].InnerText;
                }
                if (root["RENVOLIATRANSID"] != null) {
                    RenvoliaTransId = root["RENVOLIATRANSID"].InnerText;
                }
                if (root["PAYOUTID"] != null) {
                    int payoutId = 0;
                    if (int.TryParse(root["PAYOUTID"].InnerText, out payoutId))
                        PayoutId = payoutId;
                }
                if (root["PLATEID"] != null) {
                    PlateId = root["PLATEID"].InnerText;
                }
                if (root["TRIPDATE"] != null) {
                    DateTime tripDate = DateTime.MinValue;
                    if (DateTime.TryParse(root["TRIPDATE"].InnerText, out tripDate))
                        TripDate = tripDate;
                }

			} catch(Exception) {

			}
		}



        // privates ..................................
        private int _amount = 0;
        /// <summary>
        /// Strings start empty rather than null, so the getters return null only after a caller
        /// assigns null.
        /// </summary>
        private string _companyId = string.Empty;
        private string _companyName = string.Empty;
        private string _driverId = string.Empty;
        private string _fleetId = string.Empty;
        private DateTime _invoiceDate = DateTime.MinValue;
        private int _invoiceId = 0;
        private int _meterAmount = 0;
        private string _number = string.Empty;
        private string _passengerName = string.Empty;
        private string _passengerPhone = string.Empty;
        private string _pickupAddress = string.Empty;
        private string _dropoffAddress = string.Empty;
        private string _renvoliaTransId = string.Empty;
        private int _payoutId = 0;
        private string _plateId = string.Empty;
        /// <summary>
        /// Set when the voucher is constructed rather than to MinValue, so every new voucher has a
        /// trip date and writes a TRIPDATE element even if TripDate is never set.
        /// </summary>
        private DateTime _tripDate = DateTime.Now;
    }
}
