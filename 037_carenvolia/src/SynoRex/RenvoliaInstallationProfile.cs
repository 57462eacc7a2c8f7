/*
 * Converts an installation profile to and from an XML string. Each section class builds its own
 * element in a fresh XmlDocument through GetXml and reads one back through LoadXml, both reached
 * through an Xml property. A parent writes a child by appending the child's Xml string to its own
 * root's InnerXml. It reads a child by passing that child element's OuterXml to the child's Xml
 * setter, so sections exchange strings rather than shared nodes. Most loaders overwrite a field
 * only when its element is present. ApplicationDetails and TerminalDetails add one entry per row
 * element to whatever they already hold.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using ca.renvolia.SynoRex.Global;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// This is the root profile object. It serialises the client ID, client name and one
    /// installation section under RENVOLIAINSTALLATIONPROFILE.
    /// </summary>
    public class RenvoliaInstallationProfile
    {
        #region XML maintainence

        /// <summary>
        /// Root element name. LoadXml finds the root by this exact, case-sensitive name, so input
        /// with a differently named root is not recognised.
        /// </summary>
        internal const string __XMLROOTNODENAME = "RENVOLIAINSTALLATIONPROFILE";

        /// <summary>
        /// Each read builds a new XML string from the current field values. Each assignment parses
        /// the string into this same object, updating the client fields and the existing
        /// installation section in place.
        /// </summary>
        public string Xml
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Writes CLIENTID and CLIENTNAME first and the installation section's markup after them.
        /// It returns the document text with no XML declaration, because none is ever added.
        /// </summary>
        private string GetXml()
        {
            // A new document on every call, so repeated reads share no nodes and each returns an
            // independent string.
            var xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
            // The indexer returns the first child element with this name, which is the one just
            // appended. That element is then the parent for every field node below.
            XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

            // Values are written as text. For example, a ClientName of A&B is stored escaped and
            // reads back as A&B.
            AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CLIENTID", ClientId);
            AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CLIENTNAME", ClientName);

            // Appends the Installation sub-node section to the XmlRootNode
            xmlRootNode.InnerXml += InstallationDetail.Xml;

            // By now the appended installation markup has been reparsed into real child nodes, so
            // the returned text is the whole document, installation section included.
            return xml.InnerXml;
        }

        /// <summary>
        /// Expects text whose document element is RENVOLIAINSTALLATIONPROFILE. Malformed text
        /// throws XmlException during parsing. A well-formed document with another root makes the
        /// indexer return null, and the first field check then throws NullReferenceException.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            // Object initializers run in order, so XmlResolver is cleared before InnerXml starts
            // parsing. The parser therefore does not fetch external DTDs or entities that the text
            // refers to.
            var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
            var xmlRootNode = xml[__XMLROOTNODENAME];

            // A field is copied only if its element exists, so a missing element keeps the field's
            // current value. Loading a partial profile into a filled object mixes old and new
            // data. Lookup is by name, so element order does not matter, and if a name repeats the
            // first one wins.
            if (xmlRootNode["CLIENTID"] != null) { ClientId = xmlRootNode["CLIENTID"].InnerText; }
            if (xmlRootNode["CLIENTNAME"] != null) { ClientName = xmlRootNode["CLIENTNAME"].InnerText; }
            // Without a DETAIL_INSTALLATION element the existing InstallationDetail keeps all its
            // values.
            if (xmlRootNode["DETAIL_INSTALLATION"] != null)
            {
                // OuterXml passes the element together with its own tag, because the nested loader
                // looks up its root by name.
                InstallationDetail.Xml = xmlRootNode["DETAIL_INSTALLATION"].OuterXml;
            }
        }
        #endregion

        #region Internal Helper Function, XML-Specific

        /// <summary>
        /// Appends an element named xmlNodeName to root and sets its text. The ref parameters are
        /// only read and never reassigned, so callers' variables are unchanged. Setting InnerText
        /// escapes characters such as &amp; and the angle brackets, so any string round-trips as
        /// text rather than as markup.
        /// </summary>
        internal static void AddXmlNodeAndValue(ref XmlDocument xml, ref XmlNode root, string xmlNodeName, string value)
        {
            root.AppendChild(xml.CreateElement(xmlNodeName));
            // root[xmlNodeName] finds the first child with that name. If root already held an
            // element with the same name, the value would go to that earlier element. Each GetXml
            // here uses a distinct name per field, so the new element is the one found.
            root[xmlNodeName].InnerText = value;
        }

        #endregion

        #region Object Members

        /// <summary>
        /// Serialised as CLIENTID. It starts empty, so a new profile writes an empty element
        /// instead of leaving it out.
        /// </summary>
        public string ClientId = string.Empty;
        public string ClientName = string.Empty;
        /// <summary>
        /// Created together with the profile, so GetXml can always append its markup. LoadXml
        /// assigns into this same instance instead of replacing it.
        /// </summary>
        public Detail_Installation InstallationDetail = new Detail_Installation();

        #endregion

        #region Object Members

        /// <summary>
        /// Holds one installation's flat settings plus six nested sections. Every scalar field is a
        /// string stored exactly as given, the two password hash fields included, with no parsing
        /// or validation.
        /// </summary>
        public class Detail_Installation
        {
            #region XML maintainence

            /// <summary>
            /// The profile's LoadXml looks for this same literal when it hands the section over.
            /// </summary>
            internal const string __XMLROOTNODENAME = "DETAIL_INSTALLATION";

            /// <summary>
            /// Same contract as the profile's Xml: the setter expects a DETAIL_INSTALLATION element
            /// and updates this object in place.
            /// </summary>
            public string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            /// <summary>
            /// Writes the 28 scalar elements in a fixed order, then the sections.
            /// ApplicationDetails and DETAIL_TERMINALS are left out when their lists are empty. The
            /// payment, platform, table-pay and transaction sections are always written, even when
            /// all their fields are empty.
            /// </summary>
            private string GetXml()
            {
                var xml = new XmlDocument();
                xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                // The hash is written as the stored string. No hashing or encoding happens here.
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "ADMINPASSWORDHASH", AdminPasswordHash);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "BACKUPLOCATION", BackupLocation);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "BACKUPLASTDATETIME", BackupLastDateTime);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "COMPUTERNAME", ComputerName);
                // The ComputerIpAddresses field uses the singular name COMPUTERIPADDRESS, which is
                // also the name LoadXml reads, so the value round-trips.
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "COMPUTERIPADDRESS", ComputerIpAddresses);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CONFIGURATIONLEVEL", ConfigurationLevel);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CONVERTERCONFIGURATION", ConverterConfiguration);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "COUNTRY", Country);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CURRENCY", Currency);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "DEVICEPROCESSOR", DeviceProcessor);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "DEVICETYPE", DeviceType);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "ENABLEPROCESSORLOGGING", EnableProcessorLogging);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "ENABLERENVOLIALOGGING", EnableRenvoliaLogging);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "EODLASTRUN", EODLastRun);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "LANGUAGE", Language);
                // MERCHANTIDS is written between LANGUAGE and INSTALLATIONDATE. Readers look up by
                // name, so this position does not matter to LoadXml.
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "MERCHANTIDS", MerchantIds);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INSTALLATIONDATE", InstallationDate);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INSTALLATIONFOLDERSIZE", InstallationFolderSize);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INSTALLATIONID", InstallationId);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INSTALLATIONLOCATIONID", InstallationLocationId);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INSTALLATIONNICKNAME", InstallationNickname);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "LASTCONNECTDATE", LastConnectDate);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "MAINTENANCETIME", MaintenanceTime);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "NETWORKGATEWAYIP", NetworkGatewayIp);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "SOFTWAREVERSION", SoftwareVersion);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TRANSACTIONLEVEL", TransactionLevel);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "UID", UID);
                AddXmlNodeAndValue(ref xml, ref xmlRootNode, "USERPASSWORDHASH", UserPasswordHash);


                // Appends the Application sub-node section to the XmlRootNode
                if (ApplicationDetail.Count > 0) { xmlRootNode.InnerXml += ApplicationDetail.Xml; }
                // Appends the PaymentConfiguration sub-node section to the XmlRootNode
                xmlRootNode.InnerXml += PaymentDetail.Xml;
                // Appends the Platform sub-node section to the XmlRootNode
                xmlRootNode.InnerXml += PlatformDetail.Xml;
                // Appends the TablePayConfiguration sub-node section to the XmlRootNode
                xmlRootNode.InnerXml += TablePayDetail.Xml;
                // Appends the Terminal sub-node section to the XmlRootNode
                if (TerminalDetail.Count > 0) { xmlRootNode.InnerXml += TerminalDetail.Xml; }
                // Appends the Transaction sub-node section to the XmlRootNode
                xmlRootNode.InnerXml += TransactionDetail.Xml;

                // Each += above reads the root's children as text, appends one section and
                // reparses the whole string. Output order therefore follows those statements:
                // applications, payment, platform, table pay, terminals, transactions.
                return xml.InnerXml;
            }

            /// <summary>
            /// Expects a DETAIL_INSTALLATION root. Another root name gives a null lookup and a
            /// NullReferenceException at the first field check.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                var xmlRootNode = xml[__XMLROOTNODENAME];

                // As in the profile loader, absent elements leave the existing values, and the
                // first element of a repeated name wins.
                if (xmlRootNode["ADMINPASSWORDHASH"] != null) { AdminPasswordHash = xmlRootNode["ADMINPASSWORDHASH"].InnerText; }
                if (xmlRootNode["BACKUPLOCATION"] != null) { BackupLocation = xmlRootNode["BACKUPLOCATION"].InnerText; }
                if (xmlRootNode["BACKUPLASTDATETIME"] != null) { BackupLastDateTime = xmlRootNode["BACKUPLASTDATETIME"].InnerText; }
                if (xmlRootNode["COMPUTERNAME"] != null) { ComputerName = xmlRootNode["COMPUTERNAME"].InnerText; }
                if (xmlRootNode["COMPUTERIPADDRESS"] != null) { ComputerIpAddresses = xmlRootNode["COMPUTERIPADDRESS"].InnerText; }
                if (xmlRootNode["CONFIGURATIONLEVEL"] != null) { ConfigurationLevel = xmlRootNode["CONFIGURATIONLEVEL"].InnerText; }
                if (xmlRootNode["CONVERTERCONFIGURATION"] != null) { ConverterConfiguration = xmlRootNode["CONVERTERCONFIGURATION"].InnerText; }
                if (xmlRootNode["COUNTRY"] != null) { Country = xmlRootNode["COUNTRY"].InnerText; }
                if (xmlRootNode["CURRENCY"] != null) { Currency = xmlRootNode["CURRENCY"].InnerText; }
                if (xmlRootNode["DEVICEPROCESSOR"] != null) { DeviceProcessor = xmlRootNode["DEVICEPROCESSOR"].InnerText; }
                if (xmlRootNode["DEVICETYPE"] != null) { DeviceType = xmlRootNode["DEVICETYPE"].InnerText; }
                if (xmlRootNode["ENABLEPROCESSORLOGGING"] != null) { EnableProcessorLogging = xmlRootNode["ENABLEPROCESSORLOGGING"].InnerText; }
                if (xmlRootNode["ENABLERENVOLIALOGGING"] != null) { EnableRenvoliaLogging = xmlRootNode["ENABLERENVOLIALOGGING"].InnerText; }
                if (xmlRootNode["EODLASTRUN"] != null) { EODLastRun = xmlRootNode["EODLASTRUN"].InnerText; }
                if (xmlRootNode["LANGUAGE"] != null) { Language = xmlRootNode["LANGUAGE"].InnerText; }
                if (xmlRootNode["INSTALLATIONDATE"] != null) { InstallationDate = xmlRootNode["INSTALLATIONDATE"].InnerText; }
                if (xmlRootNode["INSTALLATIONFOLDERSIZE"] != null) { InstallationFolderSize = xmlRootNode["INSTALLATIONFOLDERSIZE"].InnerText; }
                if (xmlRootNode["INSTALLATIONID"] != null) { InstallationId = xmlRootNode["INSTALLATIONID"].InnerText; }
                if (xmlRootNode["INSTALLATIONLOCATIONID"] != null) { InstallationLocationId = xmlRootNode["INSTALLATIONLOCATIONID"].InnerText; }
                if (xmlRootNode["INSTALLATIONNICKNAME"] != null) { InstallationNickname = xmlRootNode["INSTALLATIONNICKNAME"].InnerText; }
                if (xmlRootNode["LASTCONNECTDATE"] != null) { LastConnectDate = xmlRootNode["LASTCONNECTDATE"].InnerText; }
                if (xmlRootNode["MAINTENANCETIME"] != null) { MaintenanceTime = xmlRootNode["MAINTENANCETIME"].InnerText; }
                if (xmlRootNode["MERCHANTIDS"] != null) { MerchantIds = xmlRootNode["MERCHANTIDS"].InnerText; }
                if (xmlRootNode["NETWORKGATEWAYIP"] != null) { NetworkGatewayIp = xmlRootNode["NETWORKGATEWAYIP"].InnerText; }
                // PFADEVICEPROCESSOR and PFADEVICETYPE are read after DEVICEPROCESSOR and
                // DEVICETYPE and set the same fields, so when both forms are present the PFA-named
                // value is kept. For example, DEVICETYPE X followed by PFADEVICETYPE Y leaves
                // DeviceType as Y. GetXml writes only the unprefixed names.
                if (xmlRootNode["PFADEVICEPROCESSOR"] != null) { DeviceProcessor = xmlRootNode["PFADEVICEPROCESSOR"].InnerText; }
                if (xmlRootNode["PFADEVICETYPE"] != null) { DeviceType = xmlRootNode["PFADEVICETYPE"].InnerText; }
                if (xmlRootNode["SOFTWAREVERSION"] != null) { SoftwareVersion = xmlRootNode["SOFTWAREVERSION"].InnerText; }
                if (xmlRootNode["TRANSACTIONLEVEL"] != null) { TransactionLevel = xmlRootNode["TRANSACTIONLEVEL"].InnerText; }
                if (xmlRootNode["UID"] != null) { UID = xmlRootNode["UID"].InnerText; }
                if (xmlRootNode["USERPASSWORDHASH"] != null) { UserPasswordHash = xmlRootNode["USERPASSWORDHASH"].InnerText; }
                // The application list sits under the mixed-case name ApplicationDetails, which
                // matches that class's root constant. Its loader appends rows, so loading into an
                // object that already has applications keeps the old entries as well.
                if (xmlRootNode["ApplicationDetails"] != null)
                {
                    ApplicationDetail.Xml = xmlRootNode["ApplicationDetails"].OuterXml;
                }
                // Each single-object section below is loaded into the existing instance. A section
                // missing from the input keeps its current values.
                if (xmlRootNode["DETAIL_PAYMENTCONFIGURATION"] != null)
                {
                    PaymentDetail.Xml = xmlRootNode["DETAIL_PAYMENTCONFIGURATION"].OuterXml;
                }
                if (xmlRootNode["DETAIL_PLATFORMCONFIGURATION"] != null)
                {
                    // Goes to one Detail_PlatformConfiguration object, whose loader always
                    // replaces PlatformValues even when the element holds only PLATFORMID.
                    PlatformDetail.Xml = xmlRootNode["DETAIL_PLATFORMCONFIGURATION"].OuterXml;
                }
                if (xmlRootNode["DETAIL_TABLEPAYCONFIGURATION"] != null)
                {
                    TablePayDetail.Xml = xmlRootNode["DETAIL_TABLEPAYCONFIGURATION"].OuterXml;
                }
                if (xmlRootNode["DETAIL_TERMINALS"] != null)
                {
                    // Terminal rows are appended to whatever TerminalDetail already contains.
                    TerminalDetail.Xml = xmlRootNode["DETAIL_TERMINALS"].OuterXml;
                }
                if (xmlRootNode["DETAIL_TRANSACTIONS"] != null)
                {
                    TransactionDetail.Xml = xmlRootNode["DETAIL_TRANSACTIONS"].OuterXml;
                }
            }
            #endregion

            #region Object Members

            /// <summary>
            /// GetXml writes this list only when it holds at least one entry, so an empty list
            /// produces no ApplicationDetails element at all.
            /// </summary>
            public ApplicationDetails ApplicationDetail = new ApplicationDetails();
            public string AdminPasswordHash = string.Empty;
            public string BackupLocation = string.Empty;
            public string BackupLastDateTime = string.Empty;
            public string ComputerName = string.Empty;
            public string ComputerIpAddresses = string.Empty;
            public string ConfigurationLevel = string.Empty;
            public string ConverterConfiguration = string.Empty;
            public string Country = string.Empty;
            public string Currency = string.Empty;
            /// <summary>
            /// LoadXml fills this from DEVICEPROCESSOR or PFADEVICEPROCESSOR, and the latter takes
            /// precedence. Only DEVICEPROCESSOR is written.
            /// </summary>
            public string DeviceProcessor = string.Empty;
            /// <summary>
            /// LoadXml fills this from DEVICETYPE or PFADEVICETYPE, and the latter takes
            /// precedence.
            /// </summary>
            public string DeviceType = string.Empty;          
            public string EnableProcessorLogging = string.Empty;   
            public string EnableRenvoliaLogging = string.Empty;  
            public string EODLastRun = string.Empty;
            public string Language = string.Empty;
            public string InstallationDate = string.Empty;
            public string InstallationFolderSize = string.Empty;
            public string InstallationId = string.Empty;
            public string InstallationLocationId = string.Empty;
            public string InstallationNickname = string.Empty;
            public string LastConnectDate = string.Empty;
            public string MaintenanceTime = string.Empty;
            public string MerchantIds = string.Empty;
            public string NetworkGatewayIp = string.Empty;
            /// <summary>
            /// Always written by GetXml, even when every field inside is empty.
            /// </summary>
            public Detail_PaymentConfiguration PaymentDetail = new Detail_PaymentConfiguration();
            public Detail_PlatformConfiguration PlatformDetail = new Detail_PlatformConfiguration();
            public string SoftwareVersion = string.Empty;
            public Detail_TablePayConfiguration TablePayDetail = new Detail_TablePayConfiguration();
            /// <summary>
            /// Written only when non-empty, under DETAIL_TERMINALS.
            /// </summary>
            public TerminalDetails TerminalDetail = new TerminalDetails();
            public Detail_Transactions TransactionDetail = new Detail_Transactions();
            public string TransactionLevel = string.Empty;
            public string UID = string.Empty;
            public string UserPasswordHash = string.Empty;
            #endregion

            #region Object Members

            /// <summary>
            /// One application row with five string fields, serialised as a DETAIL_APPLICATIONS
            /// element. ApplicationDetails writes one such element for each list entry.
            /// </summary>
            public class Detail_Applications
            {
                #region XML maintainence

                /// <summary>
                /// ApplicationDetails hands each row to this class expecting this root name, so
                /// each row element must carry it.
                /// </summary>
                internal const string __XMLROOTNODENAME = "DETAIL_APPLICATIONS";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                /// <summary>
                /// Example: AppId 12 and AppName Pos give a DETAIL_APPLICATIONS element containing
                /// APPID 12, APPNAME Pos, and empty APPTAG, COMPANYNAME and ISENABLED elements.
                /// </summary>
                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "APPID", AppId);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "APPNAME", AppName);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "APPTAG", AppTag);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "COMPANYNAME", CompanyName);
                    // IsEnabled is text, so whatever string is held is written unchanged. No true
                    // or false form is enforced.
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "ISENABLED", IsEnabled);
                    
                    return xml.InnerXml;
                }

                /// <summary>
                /// Fields whose elements are missing keep their defaults or earlier values. A root
                /// other than DETAIL_APPLICATIONS causes a NullReferenceException.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    if (xmlRootNode["APPID"] != null) { AppId = xmlRootNode["APPID"].InnerText; }
                    if (xmlRootNode["APPNAME"] != null) { AppName = xmlRootNode["APPNAME"].InnerText; }
                    if (xmlRootNode["APPTAG"] != null) { AppTag = xmlRootNode["APPTAG"].InnerText; }
                    if (xmlRootNode["COMPANYNAME"] != null) { CompanyName = xmlRootNode["COMPANYNAME"].InnerText; }
                    if (xmlRootNode["ISENABLED"] != null) { IsEnabled = xmlRootNode["ISENABLED"].InnerText; }
                }
                #endregion

                #region Object Members

                public string AppId = string.Empty;
                public string AppName = string.Empty;
                public string AppTag = string.Empty;
                public string CompanyName = string.Empty;
                public string IsEnabled = string.Empty;
                #endregion
            }

            #endregion
            #region Object Members

            /// <summary>
            /// A list of application rows that serialises under its own mixed-case root. On load it
            /// builds one Detail_Applications per child node.
            /// </summary>
            public class ApplicationDetails : List<Detail_Applications>
            {
                #region XML maintainence

                /// <summary>
                /// XML names are case-sensitive, so Detail_Installation finds this element only
                /// under this exact spelling.
                /// </summary>
                internal const string __XMLROOTNODENAME = "ApplicationDetails";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                /// <summary>
                /// An empty list yields just the empty root element. Detail_Installation skips this
                /// call in that case, so the element does not appear.
                /// </summary>
                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    foreach (var item in this)
                    {
                        // Each += reparses the accumulated rows plus the new one, so rows come out
                        // in list order.
                        xmlRootNode.InnerXml += item.Xml;
                    }

                    return xml.InnerXml;
                }

                /// <summary>
                /// The root must be named ApplicationDetails, or the lookup returns null and the
                /// loop throws NullReferenceException.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument();
                    xml.XmlResolver = null;
                    xml.InnerXml = xmlData;

                    var xmlRootNode = xml[__XMLROOTNODENAME];
                    // Every child node is passed on, not only elements, so the root should contain
                    // only DETAIL_APPLICATIONS elements. Plain whitespace between them is dropped
                    // while parsing, because XmlDocument does not preserve whitespace by default.
                    foreach (XmlNode row in xmlRootNode)
                    {
                        // Add appends and nothing clears the list first, so each load grows it by
                        // one entry per row.
                        Add(new Detail_Applications { Xml = row.OuterXml });
                    }
                }
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// Transaction counters and money totals, all held as strings, so no numeric format is
            /// imposed or checked.
            /// </summary>
            public class Detail_Transactions
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_TRANSACTIONS";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                /// <summary>
                /// Writes twelve elements in three groups: the last transaction date, eight counts,
                /// then four totals.
                /// </summary>
                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "LASTTRANSACTIONDATE", LastTransactionDate);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFTRANSACTIONS", TotalNumberOfTransactions);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFPURCHASES", TotalNumberOfPurchases);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFREFUNDS", TotalNumberOfRefunds);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFVOIDS", TotalNumberOfVoids);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFTIPADJUSTMENTS", TotalNumberOfTipAdjustments);

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFCASHIERTRANSACTIONS", TotalNumberOfCashierTransactions);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TOTALNUMBEROFTABLEPAYTRANSACTIONS", TotalNumberOfTablePayTransactions);

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TRANSACTIONTOTALS_SALES", TransactionTotals_Sales);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TRANSACTIONTOTALS_REFUNDS", TransactionTotals_Refunds);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TRANSACTIONTOTALS_VOIDS", TransactionTotals_Voids);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TRANSACTIONTOTALS_TIPADJUSTS", TransactionTotals_TipAdjusts);

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    // XmlResolver is cleared before parsing, as in the other loaders.
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    // Each counter is copied only if its element exists, so a missing counter
                    // keeps its previous text.
                    if (xmlRootNode["LASTTRANSACTIONDATE"] != null) { LastTransactionDate = xmlRootNode["LASTTRANSACTIONDATE"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFTRANSACTIONS"] != null) { TotalNumberOfTransactions = xmlRootNode["TOTALNUMBEROFTRANSACTIONS"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFPURCHASES"] != null) { TotalNumberOfPurchases = xmlRootNode["TOTALNUMBEROFPURCHASES"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFREFUNDS"] != null) { TotalNumberOfRefunds = xmlRootNode["TOTALNUMBEROFREFUNDS"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFVOIDS"] != null) { TotalNumberOfVoids = xmlRootNode["TOTALNUMBEROFVOIDS"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFTIPADJUSTMENTS"] != null) { TotalNumberOfTipAdjustments = xmlRootNode["TOTALNUMBEROFTIPADJUSTMENTS"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFCASHIERTRANSACTIONS"] != null) { TotalNumberOfCashierTransactions = xmlRootNode["TOTALNUMBEROFCASHIERTRANSACTIONS"].InnerText; }
                    if (xmlRootNode["TOTALNUMBEROFTABLEPAYTRANSACTIONS"] != null) { TotalNumberOfTablePayTransactions = xmlRootNode["TOTALNUMBEROFTABLEPAYTRANSACTIONS"].InnerText; }

                    if (xmlRootNode["TRANSACTIONTOTALS_SALES"] != null) { TransactionTotals_Sales = xmlRootNode["TRANSACTIONTOTALS_SALES"].InnerText; }
                    if (xmlRootNode["TRANSACTIONTOTALS_REFUNDS"] != null) { TransactionTotals_Refunds = xmlRootNode["TRANSACTIONTOTALS_REFUNDS"].InnerText; }
                    if (xmlRootNode["TRANSACTIONTOTALS_VOIDS"] != null) { TransactionTotals_Voids = xmlRootNode["TRANSACTIONTOTALS_VOIDS"].InnerText; }
                    if (xmlRootNode["TRANSACTIONTOTALS_TIPADJUSTS"] != null) { TransactionTotals_TipAdjusts = xmlRootNode["TRANSACTIONTOTALS_TIPADJUSTS"].InnerText; }
                }
                #endregion

                #region Object Members

                public string LastTransactionDate = string.Empty;

                public string TotalNumberOfTransactions = string.Empty;
                public string TotalNumberOfPurchases = string.Empty;
                public string TotalNumberOfRefunds = string.Empty;
                public string TotalNumberOfVoids = string.Empty;
                public string TotalNumberOfTipAdjustments = string.Empty;

                public string TotalNumberOfCashierTransactions = string.Empty;
                public string TotalNumberOfTablePayTransactions = string.Empty;
                public string TotalNumberOfFailedTransactions = string.Empty;

                /// <summary>
                /// The totals are stored and written back exactly as text, with no currency or
                /// decimal formatting applied.
                /// </summary>
                public string TransactionTotals_Sales = string.Empty;
                public string TransactionTotals_Refunds = string.Empty;
                public string TransactionTotals_Voids = string.Empty;
                public string TransactionTotals_TipAdjusts = string.Empty;
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// Receipt and approval options, each held as a string flag.
            /// </summary>
            public class Detail_PaymentConfiguration
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_PAYMENTCONFIGURATION";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    // These element names, including the SURPRESS spelling, are exactly the ones
                    // LoadXml reads. Renaming one side alone would lose that value on round trip.
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "SURPRESSBOTHRECEIPTS", SurpressBothReceipts);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "SURPRESSMERCHANTRECEIPT", SurpressMerchantReceipt);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "PRINTTIPLINEFORRECEIPT", PrintTipLineForReceipt);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CHECKFORDUPLICATETRANSACTIONS", CheckForDuplicateTransactions);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "SUPPORTPARTIALAPPROVALS", SupportPartialApprovals);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "COMBINEPAYMENTTIPSURCHARGE", CombinePaymentTipSurcharge);

                    return xml.InnerXml;
                }

                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    if (xmlRootNode["SURPRESSBOTHRECEIPTS"] != null) { SurpressBothReceipts = xmlRootNode["SURPRESSBOTHRECEIPTS"].InnerText; }
                    if (xmlRootNode["SURPRESSMERCHANTRECEIPT"] != null) { SurpressMerchantReceipt = xmlRootNode["SURPRESSMERCHANTRECEIPT"].InnerText; }
                    if (xmlRootNode["PRINTTIPLINEFORRECEIPT"] != null) { PrintTipLineForReceipt = xmlRootNode["PRINTTIPLINEFORRECEIPT"].InnerText; }
                    if (xmlRootNode["CHECKFORDUPLICATETRANSACTIONS"] != null) { CheckForDuplicateTransactions = xmlRootNode["CHECKFORDUPLICATETRANSACTIONS"].InnerText; }
                    if (xmlRootNode["SUPPORTPARTIALAPPROVALS"] != null) { SupportPartialApprovals = xmlRootNode["SUPPORTPARTIALAPPROVALS"].InnerText; }
                    if (xmlRootNode["COMBINEPAYMENTTIPSURCHARGE"] != null) { CombinePaymentTipSurcharge = xmlRootNode["COMBINEPAYMENTTIPSURCHARGE"].InnerText; }
                }
                #endregion

                #region Object Members

                public string SurpressBothReceipts = string.Empty;
                public string SurpressMerchantReceipt = string.Empty;
                public string PrintTipLineForReceipt = string.Empty;
                public string CheckForDuplicateTransactions = string.Empty;
                public string SupportPartialApprovals = string.Empty;
                public string CombinePaymentTipSurcharge = string.Empty;
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// Table-pay connection and payment-mode settings. Addresses and ports are strings and
            /// are never parsed or range-checked.
            /// </summary>
            public class Detail_TablePayConfiguration
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_TABLEPAYCONFIGURATION";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                /// <summary>
                /// Writes twelve elements: interface type, POS endpoint, request modes, payment
                /// modes, then the restaurant endpoint.
                /// </summary>
                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INTERFACETYPE", InterfaceType);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "INTERFACESUBTYPE", InterfaceSubtype);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "POSCONNECTIPADDRESS", POSConnectIpAddress);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "POSCONNECTIPPORT", POSConnectIpPort);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REQUESTBYSERVER", RequestByServer);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REQUESTBYTABLE", RequestByTable);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REQUESTBYCHECK", RequestByCheck);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "PAYBYCREDITDEBIT", PayByCreditDebit);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "PAYBYCASH", PayByCash);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "PAYBYGIFTCARD", PayByGiftCard);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "RESTAURANTIPADDRESS", RestaurantIpAddress);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "RESTAURANTIPPORT", RestaurantIpPort);

                    return xml.InnerXml;
                }

                /// <summary>
                /// Fields with missing elements keep their earlier values, as in the other loaders.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    if (xmlRootNode["INTERFACETYPE"] != null) { InterfaceType = xmlRootNode["INTERFACETYPE"].InnerText; }
                    if (xmlRootNode["INTERFACESUBTYPE"] != null) { InterfaceSubtype = xmlRootNode["INTERFACESUBTYPE"].InnerText; }
                    if (xmlRootNode["POSCONNECTIPADDRESS"] != null) { POSConnectIpAddress = xmlRootNode["POSCONNECTIPADDRESS"].InnerText; }
                    if (xmlRootNode["POSCONNECTIPPORT"] != null) { POSConnectIpPort = xmlRootNode["POSCONNECTIPPORT"].InnerText; }
                    if (xmlRootNode["REQUESTBYSERVER"] != null) { RequestByServer = xmlRootNode["REQUESTBYSERVER"].InnerText; }
                    if (xmlRootNode["REQUESTBYTABLE"] != null) { RequestByTable = xmlRootNode["REQUESTBYTABLE"].InnerText; }
                    if (xmlRootNode["REQUESTBYCHECK"] != null) { RequestByCheck = xmlRootNode["REQUESTBYCHECK"].InnerText; }
                    if (xmlRootNode["PAYBYCREDITDEBIT"] != null) { PayByCreditDebit = xmlRootNode["PAYBYCREDITDEBIT"].InnerText; }
                    if (xmlRootNode["PAYBYCASH"] != null) { PayByCash = xmlRootNode["PAYBYCASH"].InnerText; }
                    if (xmlRootNode["PAYBYGIFTCARD"] != null) { PayByGiftCard = xmlRootNode["PAYBYGIFTCARD"].InnerText; }
                    if (xmlRootNode["RESTAURANTIPADDRESS"] != null) { RestaurantIpAddress = xmlRootNode["RESTAURANTIPADDRESS"].InnerText; }
                    if (xmlRootNode["RESTAURANTIPPORT"] != null) { RestaurantIpPort = xmlRootNode["RESTAURANTIPPORT"].InnerText; }
                }
                #endregion

                #region Object Members

                public string InterfaceType = string.Empty;
                public string InterfaceSubtype = string.Empty;
                public string POSConnectIpAddress = string.Empty;
                public string POSConnectIpPort = string.Empty;
                public string RequestByServer = string.Empty;
                public string RequestByTable = string.Empty;
                public string RequestByCheck = string.Empty;
                public string PayByCreditDebit = string.Empty;
                public string PayByCash = string.Empty;
                public string PayByGiftCard = string.Empty;
                public string RestaurantIpAddress = string.Empty;
                public string RestaurantIpPort = string.Empty;
                public string ShowTableDetail = string.Empty;
                public string ShowTableName = string.Empty;
                #endregion
            }
            #endregion
            #region Object Members

            /// <summary>
            /// A platform ID plus PlatformValues, a raw XML fragment kept as text and merged into
            /// the element when it is written.
            /// </summary>
            public class Detail_PlatformConfiguration
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_PLATFORMCONFIGURATION";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "PLATFORMID", PlatformId);
                    // PlatformValues is appended as markup, not as text. It must be a well-formed
                    // fragment, or this assignment throws XmlException, and an empty string adds
                    // nothing. Example: PlatformId 3 with PlatformValues holding one element A
                    // containing 1 gives a root with PLATFORMID 3 followed by A.
                    xmlRootNode.InnerXml += PlatformValues;

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    // Removing PLATFORMID first means PlatformValues receives exactly the markup
                    // that GetXml appended. Without a PLATFORMID element, PlatformId keeps its old
                    // value and all children become PlatformValues. Unlike other fields,
                    // PlatformValues is always overwritten here, even with an empty string.
                    if (xmlRootNode["PLATFORMID"] != null)
                    {
                        PlatformId = xmlRootNode["PLATFORMID"].InnerText;
                        xmlRootNode.RemoveChild(xmlRootNode["PLATFORMID"]);
                    }
                    // Whatever follows PLATFORMID is the raw PlatformValues markup.
                    PlatformValues = xmlRootNode.InnerXml;
                }
                #endregion

                #region Object Members

                public string PlatformId = string.Empty;
                public string PlatformValues = string.Empty;
                #endregion
            }

            /// <summary>
            /// A list type whose GetXml wraps each entry's markup inside a single root element, in
            /// list order.
            /// </summary>
            public class PlatformDetails : List<Detail_PlatformConfiguration>
            {
                #region XML maintainence

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    foreach (var item in this)
                    {
                        // Each += reparses the accumulated entries together with the new one.
                        xmlRootNode.InnerXml += item.Xml;
                    }

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument();
                    xml.XmlResolver = null;
                    xml.InnerXml = xmlData;
                }
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// Register ID, IP address and location as strings. GetXml writes them under
            /// DETAIL_REGISTERCONFIGURATION.
            /// </summary>
            public class Detail_RegisterConfiguration
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_REGISTERCONFIGURATION";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    // The three elements are written in this order, each with its current string
                    // value.
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REGISTERID", RegisterId);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REGISTERIPADDRESS", RegisterIpAddress);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "REGISTERLOCATION", RegisterLocation);

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                }
                #endregion

                #region Object Members

                public string RegisterId = string.Empty;
                public string RegisterIpAddress = string.Empty;
                public string RegisterLocation = string.Empty;
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// A list type whose entries are Detail_RegisterConfiguration objects.
            /// </summary>
            public class RegisterDetails : List<Detail_RegisterConfiguration>
            {
                #region XML maintainence

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                }
                #endregion
            }
            #endregion

            #region Object Members

            /// <summary>
            /// One payment terminal. Its dates are DateTime values written as tick counts, its
            /// usage type as the enum's integer value, and the other fields as strings.
            /// </summary>
            public class Detail_TerminalConfiguration
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_TERMINALCONFIGURATION";

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    XmlNode xmlRootNode = xml[__XMLROOTNODENAME];

                    // DateTime.Ticks is never negative, so the text is plain digits. The default
                    // MinValue writes 0. The DateTime Kind is not stored, so a UTC or local value
                    // reloads with Unspecified kind.
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "CREATEDON", CreatedOn.Ticks.ToString());
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "ISDELETED", IsDeleted);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "LASTTRANSDATE", LastTransDate.Ticks.ToString());
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "LASTUSED", LastUsed.Ticks.ToString());
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TERMINALID", TerminalId);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TERMINALSERIAL", TerminalSerial);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TERMINALIPADDRESS", TerminalIpAddress);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TERMINALPORT", TerminalPort);
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "TERMINALTYPE", TerminalType);
                    // Written as the enum's number; for example, a member with value 2 writes 2.
                    // LoadXml casts that number back, so renumbering the enum members would change
                    // what stored numbers mean.
                    AddXmlNodeAndValue(ref xml, ref xmlRootNode, "USAGETYPE", ((int)UsageType).ToString());

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {
                    // One ticks variable serves all three date fields. Each TryParse sets it
                    // before it is used.
                    var ticks = default(long);
                    var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    // Text that is not a valid long leaves the field unchanged without throwing. A
                    // valid long outside DateTime's range makes the DateTime constructor throw
                    // ArgumentOutOfRangeException.
                    if (xmlRootNode["CREATEDON"] != null) { if (long.TryParse(xmlRootNode["CREATEDON"].InnerText, out ticks)) { CreatedOn = new DateTime(ticks); } }
                    if (xmlRootNode["ISDELETED"] != null) { IsDeleted = xmlRootNode["ISDELETED"].InnerText; }
                    if (xmlRootNode["LASTTRANSDATE"] != null) { if (long.TryParse(xmlRootNode["LASTTRANSDATE"].InnerText, out ticks)) { LastTransDate = new DateTime(ticks); } }
                    if (xmlRootNode["LASTUSED"] != null) { if (long.TryParse(xmlRootNode["LASTUSED"].InnerText, out ticks)) { LastUsed = new DateTime(ticks); } }
                    if (xmlRootNode["TERMINALID"] != null) { TerminalId = xmlRootNode["TERMINALID"].InnerText; }
                    if (xmlRootNode["TERMINALSERIAL"] != null) { TerminalSerial = xmlRootNode["TERMINALSERIAL"].InnerText; }
                    if (xmlRootNode["TERMINALIPADDRESS"] != null) { TerminalIpAddress = xmlRootNode["TERMINALIPADDRESS"].InnerText; }
                    if (xmlRootNode["TERMINALPORT"] != null) { TerminalPort = xmlRootNode["TERMINALPORT"].InnerText; }
                    if (xmlRootNode["TERMINALTYPE"] != null) { TerminalType = xmlRootNode["TERMINALTYPE"].InnerText; }
                    // Unlike the dates, USAGETYPE uses Convert.ToInt32, so empty or non-numeric
                    // text throws FormatException. A number with no matching enum member is still
                    // cast and kept.
                    if (xmlRootNode["USAGETYPE"] != null) { UsageType = (GlobalEnums.TerminalUsageTypes)Convert.ToInt32(xmlRootNode["USAGETYPE"].InnerText); }
                }
                #endregion

                #region Object Members

                /// <summary>
                /// The default MinValue is written as 0 ticks and reads back as MinValue.
                /// </summary>
                public DateTime CreatedOn = DateTime.MinValue;
                public string IsDeleted = string.Empty;
                /// <summary>
                /// Marked obsolete in favour of LastUsed, but it is still written and read as
                /// LASTTRANSDATE. Neither field is ever derived from the other.
                /// </summary>
                [Obsolete("Use LastUsed")]
                public DateTime LastTransDate = DateTime.MinValue;
                public DateTime LastUsed = DateTime.MinValue;
                public string TerminalId = string.Empty;
                public string TerminalSerial = string.Empty;
                public string TerminalIpAddress = string.Empty;
                public string TerminalPort = string.Empty;
                public string TerminalType = string.Empty;
                /// <summary>
                /// No initializer, so the field starts as the enum's zero value and a fresh
                /// terminal writes 0.
                /// </summary>
                public GlobalEnums.TerminalUsageTypes UsageType;
                #endregion
            }
            #endregion
            #region Object Members

            /// <summary>
            /// The terminals of an installation under DETAIL_TERMINALS. It also counts active and
            /// deleted entries by their IsDeleted text.
            /// </summary>
            public class TerminalDetails : List<Detail_TerminalConfiguration>
            {
                #region XML maintainence

                internal const string __XMLROOTNODENAME = "DETAIL_TERMINALS";
                /// <summary>
                /// An entry counts as active only if IsDeleted equals false in any letter case.
                /// DeletedTerminals counts all the rest, empty text included, so the two always add
                /// up to Count. Example: False, TRUE and an empty string give 1 active and 2
                /// deleted. A null IsDeleted throws NullReferenceException, and each read scans the
                /// whole list.
                /// </summary>
                public int ActiveTerminals => this.Where(x => x.IsDeleted.Equals("false", StringComparison.InvariantCultureIgnoreCase)).Count();
                public int DeletedTerminals => this.Where(x => !x.IsDeleted.Equals("false", StringComparison.InvariantCultureIgnoreCase)).Count();

                public string Xml
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                /// <summary>
                /// An empty list gives just the root. Detail_Installation skips writing this
                /// section in that case.
                /// </summary>
                private string GetXml()
                {
                    var xml = new XmlDocument();
                    xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
                    var xmlRootNode = xml[__XMLROOTNODENAME];

                    foreach (var item in this)
                    {
                        // Terminals are written in list order, each as a
                        // DETAIL_TERMINALCONFIGURATION element.
                        xmlRootNode.InnerXml += item.Xml;
                    }

                    return xml.InnerXml;
                }

                /// <summary>
                /// Load the xml parameter value into the corresponding object's property.
                /// </summary>
                /// <param name="xmlData">XML data - InnerXml.</param>
                private void LoadXml(string xmlData)
                {

                    var xml = new XmlDocument();
                    xml.XmlResolver = null;
                    xml.InnerXml = xmlData;

                    var xmlRootNode = xml[__XMLROOTNODENAME];
                    // Every child node is passed to a new terminal, so the root should hold only
                    // DETAIL_TERMINALCONFIGURATION elements. A root other than DETAIL_TERMINALS
                    // gives a null lookup and a NullReferenceException here.
                    foreach (XmlNode row in xmlRootNode)
                    {
                        // Entries are appended without clearing the list first, so loading twice
                        // keeps both sets of terminals.
                        Add(new Detail_TerminalConfiguration { Xml = row.OuterXml });
                    }
                }
                #endregion
            }
            #endregion
        }
        #endregion
    }
}
