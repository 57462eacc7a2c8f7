/*
 * Builds and parses the UNIOSERVICEREQUEST message through the overridden XML property. AppId,
 * Version and the terminal address and port are used unqualified and are not declared here, so
 * they come from UNIOMessageBase. GetXml always writes APPID, SERVICETYPE and VERSION and adds the
 * other elements only when they are set. For the TablePay service type it also nests the
 * TablePayTransactionParameters fragment. LoadXml reads whatever elements are present and swallows
 * parse and conversion errors. The string constructor parses on construction, and IsMessageType
 * lets a caller check raw text before constructing.
 */
using System;
using System.Xml;

namespace ca.renvolia.UNIO
{
  //
  // Service request message passed to UNIO
  //
  // Renvolia server side (C#) message
  // 
  public class UNIOServiceRequest : UNIOMessageBase
  {
    #region Properties

    public const string __XMLROOTNODENAME = "UNIOSERVICEREQUEST";

    /// <summary>
    /// These numbers are what goes into SERVICETYPE, so renumbering a member changes the message
    /// format.
    /// </summary>
    public enum ServiceTypes
    {
      Undefined = 0,

      TablePay = 1,
      Application = 10,

      AssetLoad = 95,

      Configuration = 99
    }

    /// <summary>
    /// Written as an integer into SERVICEREQUESTTYPE_TABLEPAY.
    /// </summary>
    public enum ServiceRequestTypes_TablePay
    {
      Undefined = 0,

      StartTransaction = 1,
    }

    private string _assetReceiptFooter = string.Empty;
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

    private string _assetReceiptHeader = string.Empty;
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

    private string _assetSplashScreen = string.Empty;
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

    private ServiceTypes _serviceType = ServiceTypes.Undefined;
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

    private ServiceRequestTypes_TablePay _serviceRequestType_TablePay = ServiceRequestTypes_TablePay.Undefined;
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
    /// The field starts as an instance, so GetXml can read its XML without first assigning one.
    /// </summary>
    private TablePayTransactionParameters _tablePayTransactionParameters = new TablePayTransactionParameters();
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

    #region Member Methods

    public UNIOServiceRequest()
    {
    }

    /// <summary>
    /// Runs the default constructor first, then parses. Malformed XML leaves the default values in
    /// place.
    /// </summary>
    public UNIOServiceRequest(string xml) : this()
    {
      XML = xml;
    }

    /// <summary>
    /// This is a text check only: the message must start exactly with &lt;UNIOSERVICEREQUEST&gt;
    /// and end with the closing tag. A leading XML declaration, leading whitespace, or attributes
    /// on the root all fail it. GetXml output passes, because its root always has children and no
    /// declaration.
    /// </summary>
    public static bool IsMessageType(string message)
    {
      return ((string.IsNullOrEmpty(message) == false) && (message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) && message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME))));
    }

    #region GetXml / LoadXml

    private string GetXml()
    {
      XmlDocument xmlDocument = new XmlDocument();

      xmlDocument.AppendChild(xmlDocument.CreateElement(__XMLROOTNODENAME));

      xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("APPID"));
      xmlDocument[__XMLROOTNODENAME]["APPID"].InnerText = this.AppId.ToString();

      xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("SERVICETYPE"));
      xmlDocument[__XMLROOTNODENAME]["SERVICETYPE"].InnerText = ((int)_serviceType).ToString();

      xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("VERSION"));
      xmlDocument[__XMLROOTNODENAME]["VERSION"].InnerText = Version.ToString();

      // Undefined (0) is not written, so a reload leaves this value at Undefined.
      if (_serviceRequestType_TablePay != ServiceRequestTypes_TablePay.Undefined)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("SERVICEREQUESTTYPE_TABLEPAY"));
        xmlDocument[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText = ((int)_serviceRequestType_TablePay).ToString();
      }

      if (string.IsNullOrWhiteSpace(TerminalIPAddress) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("TERMINALIP"));
        xmlDocument[__XMLROOTNODENAME]["TERMINALIP"].InnerText = TerminalIPAddress;
      }

      // A port of 0 or less is not written.
      if (TerminalIPPort > 0)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("TERMINALPORT"));
        xmlDocument[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = TerminalIPPort.ToString();
      }

      if (_serviceType == ServiceTypes.TablePay)
      {
        // Appending through InnerXml re-parses the existing children together with the fragment,
        // so the nested element comes after TERMINALPORT. It is present, possibly empty, whenever
        // ServiceType is TablePay.
        xmlDocument[__XMLROOTNODENAME].InnerXml += this.TablePayTransactionParameters.XML;
      }

      if (string.IsNullOrWhiteSpace(this.AssetReceiptFooter) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("ASSETRECEIPTFOOTER"));
        xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText = this.AssetReceiptFooter;
      }

      if (string.IsNullOrWhiteSpace(this.AssetReceiptHeader) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("ASSETRECEIPTHEADER"));
        xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText = this.AssetReceiptHeader;
      }

      if (string.IsNullOrWhiteSpace(this.AssetSplashScreen) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("ASSETSPLASHSCREEN"));
        xmlDocument[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText = this.AssetSplashScreen;
      }

      // The document's InnerXml has no XML declaration, which fits the start check in
      // IsMessageType.
      return xmlDocument.InnerXml;
    }

    private void LoadXml(string xmlData)
    {
      // Any parse or conversion failure is swallowed, and fields read before the failure keep
      // their new values. For example, a non-numeric SERVICETYPE throws a FormatException, so
      // TERMINALIP, TERMINALPORT, VERSION and the nested parameters are never read.
      try
      {
        XmlDocument xmlDocument = new System.Xml.XmlDocument();
        // Clearing the resolver keeps the parser from fetching external DTDs or entities.
        xmlDocument.XmlResolver = null;
        xmlDocument.InnerXml = xmlData;

        if (xmlDocument[__XMLROOTNODENAME] == null) { return; }

        if (xmlDocument[__XMLROOTNODENAME]["APPID"] != null)
        {
          // A blank APPID leaves the current AppId unchanged.
          if (string.IsNullOrWhiteSpace(xmlDocument[__XMLROOTNODENAME]["APPID"].InnerText) == false)
          {
            AppId = xmlDocument[__XMLROOTNODENAME]["APPID"].InnerText;
          }
        }

        if (xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"] != null)
        {
          this.AssetReceiptFooter = xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTFOOTER"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"] != null)
        {
          this.AssetReceiptHeader = xmlDocument[__XMLROOTNODENAME]["ASSETRECEIPTHEADER"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"] != null)
        {
          this.AssetSplashScreen = xmlDocument[__XMLROOTNODENAME]["ASSETSPLASHSCREEN"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["SERVICETYPE"] != null)
        {
          // The integer is cast without range checking, so a value such as 7 becomes an unnamed
          // ServiceTypes value.
          ServiceType = (ServiceTypes)Convert.ToInt32(xmlDocument[__XMLROOTNODENAME]["SERVICETYPE"].InnerText);
        }

        if (xmlDocument[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"] != null)
        {
          ServiceRequestType_TablePay = (ServiceRequestTypes_TablePay)Convert.ToInt32(xmlDocument[__XMLROOTNODENAME]["SERVICEREQUESTTYPE_TABLEPAY"].InnerText);
        }

        if (xmlDocument[__XMLROOTNODENAME]["TERMINALIP"] != null)
        {
          TerminalIPAddress = xmlDocument[__XMLROOTNODENAME]["TERMINALIP"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["TERMINALPORT"] != null)
        {
          TerminalIPPort = Convert.ToInt32(xmlDocument[__XMLROOTNODENAME]["TERMINALPORT"].InnerText);
        }

        if (xmlDocument[__XMLROOTNODENAME]["VERSION"] != null)
        {
          Version = Convert.ToInt32(xmlDocument[__XMLROOTNODENAME]["VERSION"].InnerText);
        }

        // This depends on SERVICETYPE having been read above, so it must stay after that step.
        // OuterXml is passed so that the nested LoadXml finds its own root element.
        if (this.ServiceType == ServiceTypes.TablePay && xmlDocument[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"] != null)
        {
          this.TablePayTransactionParameters.XML = xmlDocument[__XMLROOTNODENAME]["TABLEPAYTRANSACTIONPARAMETERS"].OuterXml;
        }
      }
      catch (Exception)
      {
      }
    }

    #endregion

    #endregion
  }
}
