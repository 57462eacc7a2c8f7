/*
 * Stores one contact's names, phones, e-mail addresses and notification choices, and converts them
 * to and from a single XML element whose attributes carry each value. Every string setter trims
 * its input, so values set directly or loaded from XML are stored without surrounding whitespace.
 * Passing null to one of these setters throws a NullReferenceException from Trim. Setting XmlData
 * loads into the existing object and changes only the values whose attributes are present.
 */
using System;
using System.Xml;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// Provides a generic container for a Renvolia contact/messaging portal
    /// </summary>
    [Serializable]
    public class RenvoliaContact
    {
        public const String __XMLROOTNODENAME = "RenvoliaContact";

        /// <summary>
        /// Fields start as empty strings, and the setters cannot store null, so getters and
        /// GetXmlData never yield null strings.
        /// </summary>
        private String _clientId = String.Empty;
        private String _emailAddress = String.Empty;
        private String _emailAddress2 = String.Empty;
        private String _fax = String.Empty;
        private String _firstName = String.Empty;
        private Guid _guid = Guid.Empty;
        private String _lastName = String.Empty;
        private String _mobilePhone = String.Empty;
        private String _officePhone = String.Empty;
        private String _title = String.Empty;
        private NotificationFlags _notificationFlags = NotificationFlags.None;

        public String ClientId
        {
            get { return this._clientId; }
            set { this._clientId = value.Trim(); }
        }
        public String EmailAddress
        {
            get { return this._emailAddress; }
            set { this._emailAddress = value.Trim(); }
        }
        public String EmailAddress2
        {
            get { return this._emailAddress2; }
            set { this._emailAddress2 = value.Trim(); }
        }
        public String Fax
        {
            get { return this._fax; }
            set { this._fax = value.Trim(); }
        }
        public String FirstName
        {
            get { return this._firstName; }
            set { this._firstName = value.Trim(); }
        }
        public Guid Guid
        {
            get { return this._guid; }
            set { this._guid = value; }
        }
        /// <summary>
        /// True until a non-empty Guid is assigned, either directly or through an XML Guid
        /// attribute.
        /// </summary>
        public Boolean IsNew { get { return this._guid == Guid.Empty; } }
        public String LastName
        {
            get { return this._lastName; }
            set { this._lastName = value.Trim(); }
        }
        public String MobilePhone
        {
            get { return this._mobilePhone; }
            set { this._mobilePhone = value.Trim(); }
        }
        /// <summary>
        /// Joins first and last name with one space and trims the result. "Ann" and "" give "Ann",
        /// and two empty names give an empty string.
        /// </summary>
        public String Name
        {
            get { return String.Format("{0} {1}", this.FirstName, this.LastName).Trim(); }
        }
        public NotificationFlags Notifications
        {
            get { return this._notificationFlags; }
            set { this._notificationFlags = value; }
        }
        public String OfficePhone
        {
            get { return this._officePhone; }
            set { this._officePhone = value.Trim(); }
        }
        public String Title
        {
            get { return this._title; }
            set { this._title = value.Trim(); }
        }

        /// <summary>
        /// The values are distinct powers of two so they can be combined; Invoices | Licensing is
        /// 6.
        /// </summary>
        [Flags]
        public enum NotificationFlags
        {
            None = 0,
            AdministrativeAlerts = 1,
            Invoices = 2,
            Licensing = 4
        }

        /// <summary>
        /// Getting builds a new XML string each time, and setting parses the string and merges it
        /// into this contact.
        /// </summary>
        public String XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }


        #region Xml Data
        /// <summary>
        /// All eleven attributes are written on every call, empty ones included, so the output
        /// always carries a full set for LoadXmlData. XmlDocument escapes attribute values as
        /// needed.
        /// </summary>
        private String GetXmlData()
        {
            XmlDocument document = new XmlDocument();
            document.AppendChild(document.CreateElement(__XMLROOTNODENAME));
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("ClientId"));
            document[__XMLROOTNODENAME].Attributes["ClientId"].Value = this.ClientId.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("EmailAddress"));
            document[__XMLROOTNODENAME].Attributes["EmailAddress"].Value = this.EmailAddress.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("EmailAddress2"));
            document[__XMLROOTNODENAME].Attributes["EmailAddress2"].Value = this.EmailAddress2.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("Fax"));
            document[__XMLROOTNODENAME].Attributes["Fax"].Value = this.Fax.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("FirstName"));
            document[__XMLROOTNODENAME].Attributes["FirstName"].Value = this.FirstName.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("Guid"));
            document[__XMLROOTNODENAME].Attributes["Guid"].Value = this.Guid.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("LastName"));
            document[__XMLROOTNODENAME].Attributes["LastName"].Value = this.LastName.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("MobilePhone"));
            document[__XMLROOTNODENAME].Attributes["MobilePhone"].Value = this.MobilePhone.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("Notifications"));
            // Enum.ToString writes a combined value as its names joined by commas, for example
            // "Invoices, Licensing", which Enum.Parse in LoadXmlData reads back.
            document[__XMLROOTNODENAME].Attributes["Notifications"].Value = this.Notifications.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("OfficePhone"));
            document[__XMLROOTNODENAME].Attributes["OfficePhone"].Value = this.OfficePhone.ToString();
            document[__XMLROOTNODENAME].Attributes.Append(document.CreateAttribute("Title"));
            document[__XMLROOTNODENAME].Attributes["Title"].Value = this.Title.ToString();



            return document.InnerXml;
        }
        /// <summary>
        /// Attributes are applied in a fixed order inside one try block, so the first one that
        /// throws stops the rest. With Notifications="Unknown", Enum.Parse throws: OfficePhone and
        /// Title keep their old values, while the earlier attributes are already set. Malformed XML
        /// or a missing root element changes nothing.
        /// </summary>
        private void LoadXmlData(String xmlData)
        {
            try
            {
                XmlDocument document = new XmlDocument();
                document.XmlResolver = null;
                document.InnerXml = xmlData;

                if (document[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                if (document[__XMLROOTNODENAME].Attributes["ClientId"] != null)
                {
                    this.ClientId = document[__XMLROOTNODENAME].Attributes["ClientId"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["EmailAddress"] != null)
                {
                    this.EmailAddress = document[__XMLROOTNODENAME].Attributes["EmailAddress"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["EmailAddress2"] != null)
                {
                    this.EmailAddress2 = document[__XMLROOTNODENAME].Attributes["EmailAddress2"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["Fax"] != null)
                {
                    this.Fax = document[__XMLROOTNODENAME].Attributes["Fax"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["FirstName"] != null)
                {
                    this.FirstName = document[__XMLROOTNODENAME].Attributes["FirstName"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["Guid"] != null)
                {
                    // A blank Guid attribute is skipped, and the current id is kept. Text that is
                    // not a valid Guid throws and ends the load as described above.
                    if (!string.IsNullOrWhiteSpace(document[__XMLROOTNODENAME].Attributes["Guid"].Value))
                    {
                        this.Guid = new System.Guid(document[__XMLROOTNODENAME].Attributes["Guid"].Value);
                    }
                }

                if (document[__XMLROOTNODENAME].Attributes["LastName"] != null)
                {
                    this.LastName = document[__XMLROOTNODENAME].Attributes["LastName"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["MobilePhone"] != null)
                {
                    this.MobilePhone = document[__XMLROOTNODENAME].Attributes["MobilePhone"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["Notifications"] != null)
                {
                    // Enum.Parse also accepts the numeric form, so "6" gives Invoices | Licensing.
                    // Here it is case-sensitive, so "invoices" throws.
                    this.Notifications = (RenvoliaContact.NotificationFlags)Enum.Parse(typeof(RenvoliaContact.NotificationFlags), document[__XMLROOTNODENAME].Attributes["Notifications"].Value);
                }

                if (document[__XMLROOTNODENAME].Attributes["OfficePhone"] != null)
                {
                    this.OfficePhone = document[__XMLROOTNODENAME].Attributes["OfficePhone"].Value;
                }

                if (document[__XMLROOTNODENAME].Attributes["Title"] != null)
                {
                    this.Title = document[__XMLROOTNODENAME].Attributes["Title"].Value;
                }
            }
            catch (Exception)
            {
                // DO NOTHING
            }
        }
        #endregion
    }
}
