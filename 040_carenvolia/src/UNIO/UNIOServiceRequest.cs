/*
 * Represents a service request as an XML document rooted at UNIOSERVICEREQUEST and converts it
 * both ways through the XML property. Reading the property builds the document from the current
 * fields. Assigning it, or passing XML to the constructor, parses the text and overwrites only the
 * fields whose elements are present. TablePay requests nest the TablePayTransactionParameters
 * document, which is written and read only when ServiceType is TablePay, so SERVICETYPE must be
 * parsed before that nested element is read. Enum values travel as their integer values.
 */
using System;
using System.Xml;

namespace ca.renvolia.UNIO
{
    /// <summary>
    /// used to represent UNIO Service Request API
    /// </summary>
    public class UNIOServiceRequest : UNIOMessageBase
    {
        #region Public Types
        /// <summary>
        /// used to send specific request to a particular UNIO service
        /// </summary>
        public enum ServiceRequestTypes_TablePay
        {
            /// <summary>
            /// These integers travel in the SERVICEREQUESTTYPE_TABLEPAY element; Undefined (0)
            /// means the element is not written at all.
            /// </summary>
            Undefined = 0,
            StartTransaction = 1
        }
        /// <summary>
        /// different service types
        /// </summary>
        public enum ServiceTypes
        {
            /// <summary>
            /// These integers are the SERVICETYPE values in the XML, so changing one changes what a
            /// peer reads. Any other integer read back is cast without a check.
            /// </summary>
            Undefined = 0,
            TablePay = 1,
            Application = 10,
            AssetLoad = 95,
            Configuration = 99
        }
        #endregion
        #region Public Properties

        /// <summary>
        /// optional image sent in <see cref="ServiceTypes.Configuration"/> requests
        /// </summary>
        public string AssetReceiptFooter
        {
            get
            {
                return _assetReceiptFooter;
            }
            set
            {
                _assetReceiptFooter = value;
            }
        }

        /// <summary>
        /// optional image sent in <see cref="ServiceTypes.Configuration"/> requests
        /// </summary>
        public string AssetReceiptHeader
        {
            get
            {
                return _assetReceiptHeader;
            }
            set
            {
                _assetReceiptHeader = value;
            }
        }

        /// <summary>
        /// optional file path to load on a <see cref="ServiceTypes.AssetLoad"/> request 
        /// </summary>
        public string AssetSplashScreen
        {
            get
            {
                return _assetSplashScreen;
            }
            set
            {
                _assetSplashScreen = value;
            }
        }

        /// <summary>
        /// determines which service the terminal is trying to run
        /// </summary>
        public ServiceTypes ServiceType
        {
            get
            {
                return _serviceType;
            }
            set
            {
                _serviceType = value;
            }
        }

        /// <summary>
        /// refines the service that is about to be processed
        /// we can have multiple service type that needs additional context to function correctly
        /// </summary>
        public ServiceRequestTypes_TablePay ServiceRequestType_TablePay
        {
            get
            {
                return _serviceRequestType_TablePay;
            }
            set
            {
                _serviceRequestType_TablePay = value;
            }
        }

        /// <summary>
        /// storage container for all relevant data used in the TablePayTransaction
        /// </summary>
        public TablePayTransactionParameters TablePayTransactionParameters
        {
            get
            {
                return _tablePayTransactionParameters;
            }
            set
            {
                _tablePayTransactionParameters = value;
            }
        }

        /// <summary>
        /// Xml representation of a UNIO request
        /// </summary>
        public override string XML
        {
            get
            {
                return GetXml();
            }
            set
            {
                LoadXml(value);
            }
        }
        #endregion

        #region Constructor
        public UNIOServiceRequest()
        {
        }

        /// <summary>
        /// XML that is invalid or has another root leaves the fields at their defaults, since
        /// LoadXml swallows parse errors and returns when the root is missing.
        /// </summary>
        public UNIOServiceRequest(string xml) : this()
        {
            XML = xml;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// this method checks whether the message is wrapped in the document root node of a service request
        /// </summary>
        public static bool IsMessageType(string message)
        {
            // Tests only the exact outer tags as text.
            // <UNIOSERVICEREQUEST>...</UNIOSERVICEREQUEST> passes; leading whitespace, an XML
            // declaration or attributes on the root fail, and null or empty input returns false.
            return !(string.IsNullOrEmpty(message) || message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) == false || message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME)) == false);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// creates the request in XML format
        /// </summary>
        /// <returns></returns>
        private string GetXml()
        {
            //
            // Create the new Document
            //
            var xd = new XmlDocument();

            // APPID, SERVICETYPE and VERSION are always written first, in that order. For AppId
            // A1, TablePay and version 1, the text begins
            // <UNIOSERVICEREQUEST><APPID>A1</APPID><SERVICETYPE>1</SERVICETYPE><VERSION>1</VERSION>.
            xd.AppendChild(xd.CreateElement(__XMLROOTNODENAME));

            //
            // Add Required Entries
            //
            xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("APPID"));
            xd[__XMLROOTNODENAME]["APPID"].InnerText = AppId.ToString();

            xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("SERVICETYPE"));
            // The enum is written as its integer, for example TablePay as 1, which LoadXml casts
            // back.
            xd[__XMLROOTNODENAME]["SERVICETYPE"].InnerText = ((int)_serviceType).ToString();

            xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("VERSION"));
            xd[__XMLROOTNODENAME]["VERSION"].InnerText = Version.ToString();

            //
            // Add Optional Parameters
            //
            if (_serviceRequestType_TablePay != ServiceRequestTypes_TablePay.Undefined)
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("SERVICEREQUESTTYPE_TABLEPAY"));
                xd[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText = ((int)_serviceRequestType_TablePay).ToString();
            }

            if (!string.IsNullOrWhiteSpace(TerminalIPAddress))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("TERMINALIP"));
                xd[__XMLROOTNODENAME]["TERMINALIP"].InnerText = TerminalIPAddress;
            }

            // A port of zero or below counts as unset and is omitted.
            if (TerminalIPPort > 0)
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("TERMINALPORT"));
                xd[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = TerminalIPPort.ToString();
            }

            // process remaining (service specific inner xml)
            if (_serviceType == ServiceTypes.TablePay)
            {
                // TABLE PAY PARAMETERS
                xd[__XMLROOTNODENAME].InnerXml += TablePayTransactionParameters.XML;
            }

            // process additional details
            if (!string.IsNullOrWhiteSpace(AssetReceiptFooter))
            {
                // Asset elements follow any nested TablePay element and are written whenever
                // non-blank, whatever the ServiceType is.
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("ASSETRECEIPTFOOTER"));
                xd[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText = AssetReceiptFooter;
            }

            if (!string.IsNullOrWhiteSpace(AssetReceiptHeader))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("ASSETRECEIPTHEADER"));
                xd[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText = AssetReceiptHeader;
            }

            if (!string.IsNullOrWhiteSpace(AssetSplashScreen))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("ASSETSPLASHSCREEN"));
                xd[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText = AssetSplashScreen;
            }
            // The document carries no XML declaration, which matches the StartsWith test in
            // IsMessageType.
            return xd.InnerXml;
        }

        /// <summary>
        /// transforms XML string into object instance
        /// </summary>
        /// <param name="xmlData"></param>
        /// <returns></returns>
        private void LoadXml(string xmlData)
        {
            // Any exception, such as malformed XML or a non-numeric SERVICETYPE, TERMINALPORT or
            // VERSION, is swallowed. Fields read before the failure keep their new values and
            // later ones stay unchanged: with SERVICETYPE set to x, the asset fields are loaded
            // but TERMINALIP, VERSION and the TablePay parameters are not.
            try
            {
                // XmlResolver is set to null before InnerXml, so parsing does not fetch external
                // resources such as DTDs.
                var xd = new XmlDocument {XmlResolver = null, InnerXml = xmlData};

                if (xd[__XMLROOTNODENAME] == null)
                    return;

                // AppId is replaced only by non-blank text, whereas the other text elements
                // overwrite their fields even when empty.
                if (xd[__XMLROOTNODENAME]["APPID"] != null &&
                    !string.IsNullOrWhiteSpace(xd[__XMLROOTNODENAME]["APPID"].InnerText)
                    )
                {
                    AppId = xd[__XMLROOTNODENAME]["APPID"].InnerText;
                }

                if (xd[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"] != null)
                {
                    AssetReceiptFooter = xd[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText;
                }

                if (xd[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"] != null)
                {
                    AssetReceiptHeader = xd[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText;
                }

                if (xd[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"] != null)
                {
                    AssetSplashScreen = xd[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText;
                }

                if (xd[__XMLROOTNODENAME]["SERVICETYPE"] != null)
                {
                    // The cast accepts any integer, so 7 yields an unnamed ServiceTypes value;
                    // empty text throws and ends the load.
                    ServiceType = (ServiceTypes)Convert.ToInt32(xd[__XMLROOTNODENAME]["SERVICETYPE"].InnerText);
                }

                if (xd[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"] != null)
                {
                    ServiceRequestType_TablePay = (ServiceRequestTypes_TablePay)Convert.ToInt32(xd[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText);
                }

                if (xd[__XMLROOTNODENAME]["TERMINALIP"] != null)
                {
                    TerminalIPAddress = xd[__XMLROOTNODENAME]["TERMINALIP"].InnerText;
                }

                if (xd[__XMLROOTNODENAME]["TERMINALPORT"] != null)
                {
                    TerminalIPPort = Convert.ToInt32(xd[__XMLROOTNODENAME]["TERMINALPORT"].InnerText);
                }

                if (xd[__XMLROOTNODENAME]["VERSION"] != null)
                {
                    // Version starts at 1 in the base class and keeps that value when no VERSION
                    // element is present.
                    Version = Convert.ToInt32(xd[__XMLROOTNODENAME]["VERSION"].InnerText);
                }

                // Relies on ServiceType having been set above, from this XML or before it.
                // OuterXml is passed because the parameters object looks for its own root element.
                if (ServiceType == ServiceTypes.TablePay && xd[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"] != null)
                {
                    TablePayTransactionParameters.XML = xd[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"].OuterXml;
                }
            }
            catch (Exception) // well lets not bomb if we cant parse the XML - we'll reply with error message instead
            {
            }
        }
        #endregion

        #region Variables and Constants

        /// <summary>
        /// Root element name shared by GetXml, LoadXml and IsMessageType.
        /// </summary>
        public const string __XMLROOTNODENAME = "UNIOSERVICEREQUEST";

        private string _assetReceiptFooter = string.Empty,
                       _assetReceiptHeader = string.Empty,
                       _assetSplashScreen = string.Empty;

        private ServiceTypes _serviceType = ServiceTypes.Undefined;

        private ServiceRequestTypes_TablePay _serviceRequestType_TablePay = ServiceRequestTypes_TablePay.Undefined;

        /// <summary>
        /// Created up front so GetXml and LoadXml can use it without a null check; LoadXml fills
        /// this same instance rather than replacing it.
        /// </summary>
        private TablePayTransactionParameters _tablePayTransactionParameters = new TablePayTransactionParameters();
        #endregion
    }
}
