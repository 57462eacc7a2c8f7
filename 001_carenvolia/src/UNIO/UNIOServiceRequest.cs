/*
 * Represents a UNIO service request and serializes it to and from XML rooted at UNIOSERVICEREQUEST
 * through the overridden XML property. AppId, Version, TerminalIPAddress and TerminalIPPort are
 * inherited from UNIOMessageBase, while the asset texts, service type and TablePay fields are kept
 * here. For the TablePay service type the nested TablePayTransactionParameters fragment is
 * embedded inside the root and read back the same way. The terminal connector checks IsMessageType
 * on this class before trying the generic UNIOMessage.
 */
using System;
using System.Xml;

#region Version_5.25.2 (Renvolia_20190123)
namespace ca.renvolia.UNIO
{
    public class UNIOServiceRequest : UNIOMessageBase
    {
		public const string __XMLROOTNODENAME = "UNIOSERVICEREQUEST";

		private string _assetReceiptFooter = string.Empty;
		private string _assetReceiptHeader = string.Empty;
		private string _assetSplashScreen = string.Empty;
		/// <summary>
		/// Defaults to Undefined (0), under which no TablePay parameters are written or read.
		/// </summary>
		private ServiceTypes _serviceType;

        public enum ServiceRequestTypes_TablePay
        {
            Undefined = 0,
            StartTransaction = 1
        }

        /// <summary>
        /// The XML carries these integers, not the names, so renumbering a member changes what is
        /// written and how older text is read.
        /// </summary>
        public enum ServiceTypes
        {
            Undefined = 0,
            TablePay = 1,
            Application = 10,
            AssetLoad = 95,
            Configuration = 99
        }

		private ServiceRequestTypes_TablePay _serviceRequestType_TablePay;
		/// <summary>
		/// Created up front so the getter returns an object unless a caller assigns null.
		/// </summary>
		private TablePayTransactionParameters _tablePayTransactionParameters = new TablePayTransactionParameters();

        public UNIOServiceRequest() : base()
        {
        }

		/// <summary>
		/// Malformed xml leaves the constructor defaults in place because LoadXml swallows its
		/// errors.
		/// </summary>
		public UNIOServiceRequest(string xml) : this()
		{
			this.XML = xml;
		}

		public string AssetReceiptFooter
		{
			get
			{
				return this._assetReceiptFooter;
			}
			set
			{
				this._assetReceiptFooter = value;
			}
		}

		public string AssetReceiptHeader
		{
			get
			{
				return this._assetReceiptHeader;
			}
			set
			{
				this._assetReceiptHeader = value;
			}
		}

		public string AssetSplashScreen
		{
			get
			{
				return this._assetSplashScreen;
			}
			set
			{
				this._assetSplashScreen = value;
			}
		}

		public ServiceTypes ServiceType
		{
			get
			{
				return this._serviceType;
			}
			set
			{
				this._serviceType = value;
			}
		}

		public ServiceRequestTypes_TablePay ServiceRequestType_TablePay
		{
			get
			{
				return this._serviceRequestType_TablePay;
			}
			set
			{
				this._serviceRequestType_TablePay = value;
			}
		}

		public TablePayTransactionParameters TablePayTransactionParameters
		{
			get
			{
				return this._tablePayTransactionParameters;
			}
			set
			{
				this._tablePayTransactionParameters = value;
			}
		}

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

        /// <summary>
        /// A plain string test: the text must start with exactly "&lt;UNIOSERVICEREQUEST&gt;" and
        /// end with the closing tag, so an XML declaration, attributes on the root or surrounding
        /// whitespace make it fail.
        /// </summary>
        public static bool IsMessageType(string message)
        {
            return (!string.IsNullOrEmpty(message) && message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) && message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME)));
        }

		private string GetXml()
		{
			XmlDocument doc = new XmlDocument();

			doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

			// APPID
			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("APPID"));
			// APPID, SERVICETYPE and VERSION are always written; the remaining elements appear
			// only when they hold a value.
			doc[__XMLROOTNODENAME]["APPID"].InnerText = this.AppId.ToString();

			// SERVICETYPE
			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SERVICETYPE"));
			// Written as the enum's integer, for example TablePay as 1 and Configuration as 99.
			doc[__XMLROOTNODENAME]["SERVICETYPE"].InnerText = ((int)_serviceType).ToString();

			// VERSION
			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VERSION"));
			doc[__XMLROOTNODENAME]["VERSION"].InnerText = this.Version.ToString();

			if (this._serviceRequestType_TablePay != ServiceRequestTypes_TablePay.Undefined)
			{
				// SERVICEREQUEST_TABLEPAY
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SERVICEREQUESTTYPE_TABLEPAY"));
				doc[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText = ((int)_serviceRequestType_TablePay).ToString();
			}

			if (!string.IsNullOrWhiteSpace(this.TerminalIPAddress))
			{
				// TERMINALIP
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALIP"));
				doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText = this.TerminalIPAddress;
			}

			if (this.TerminalIPPort > 0)
			{
				// TERMINALPORT
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALPORT"));
				doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = this.TerminalIPPort.ToString();
			}

			if (this._serviceType == ServiceTypes.TablePay)
			{
				// TABLEPAYTRANSACTIONPARAMETERS
				doc[__XMLROOTNODENAME].InnerXml += this.TablePayTransactionParameters.XML;
			}

			if (!string.IsNullOrWhiteSpace(this.AssetReceiptFooter))
			{
				// ASSETRECEIPTFOOTER
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ASSETRECEIPTFOOTER"));
				doc[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText = this.AssetReceiptFooter;
			}

			if (!string.IsNullOrWhiteSpace(this.AssetReceiptHeader))
			{
				// ASSETRECEIPTHEADER
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ASSETRECEIPTHEADER"));
				doc[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText = this.AssetReceiptHeader;
			}

			if (!string.IsNullOrWhiteSpace(this.AssetSplashScreen))
			{
				// ASSETSPLASHSCREEN
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ASSETSPLASHSCREEN"));
				doc[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText = this.AssetSplashScreen;
			}

			return doc.InnerXml;
		}

		private void LoadXml(string xmlData)
		{
			try
			{
				XmlDocument doc = new XmlDocument();

				doc.InnerXml = xmlData;

				// A missing root or unparsable text leaves every field unchanged. A non-numeric
				// SERVICETYPE, SERVICEREQUESTTYPE_TABLEPAY, TERMINALPORT or VERSION throws into
				// the empty catch, so the fields after it in this order stay unset.
				if (doc[__XMLROOTNODENAME] == null)
					return;

				// A blank APPID element is ignored, so an AppId that is already set is kept.
				if (doc[__XMLROOTNODENAME]["APPID"] != null)
					if (!string.IsNullOrWhiteSpace(doc[__XMLROOTNODENAME]["APPID"].InnerText))
						this.AppId = doc[__XMLROOTNODENAME]["APPID"].InnerText;

				if (doc[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"] != null)
					this.AssetReceiptFooter = doc[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText;

				if (doc[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"] != null)
					this.AssetReceiptHeader = doc[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText;

				if (doc[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"] != null)
					this.AssetSplashScreen = doc[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText;

				if (doc[__XMLROOTNODENAME]["SERVICETYPE"] != null)
					this.ServiceType = (ServiceTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["SERVICETYPE"].InnerText);

				if (doc[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"] != null)
					this.ServiceRequestType_TablePay = (ServiceRequestTypes_TablePay)Convert.ToInt32(doc[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText);

				if (doc[__XMLROOTNODENAME]["TERMINALIP"] != null)
					this.TerminalIPAddress = doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText;

				if (doc[__XMLROOTNODENAME]["TERMINALPORT"] != null)
					this.TerminalIPPort = Convert.ToInt32(doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText);

				if (doc[__XMLROOTNODENAME]["VERSION"] != null)
					this.Version = Convert.ToInt32(doc[__XMLROOTNODENAME]["VERSION"].InnerText);

				// Relies on SERVICETYPE having been read above; parameters inside a message of any
				// other service type are ignored.
				if (this.ServiceType == ServiceTypes.TablePay)
				{
					if (doc[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"] != null)
						this.TablePayTransactionParameters.XML = doc[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"].OuterXml;
				}
			}
			catch (Exception)
			{
			}
		}
    }
}
#endregion
