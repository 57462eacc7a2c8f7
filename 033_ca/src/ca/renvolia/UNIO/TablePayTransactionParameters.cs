/*
 * Converts the server, table and check values of a TablePay transaction to and from a small XML
 * fragment through the XML property. UNIOServiceRequest nests this fragment in its own XML.
 * Writing leaves out blank fields. Reading sets only the fields whose elements are present.
 */
using System;
using System.Xml;

namespace ca.renvolia.UNIO
{
  //
  // TablePay transaction parameters carried in UNIO service requests
  //
  // Renvolia server side (C#) message
  // 
  public class TablePayTransactionParameters
  {
    #region Properties

    public const string __XMLROOTNODENAME = "TABLEPAYTRANSACTIONPARAMETERS";

    private string _server = string.Empty;
    public string Server
    {
      get { return _server; }
      set { _server = value; }
    }

    private string _table = string.Empty;
    public string Table
    {
      get { return _table; }
      set { _table = value; }
    }

    private string _check = string.Empty;
    public string Check
    {
      get { return _check; }
      set { _check = value; }
    }

    public string XML 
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

    private string GetXml()
    {
      XmlDocument xmlDocument = new XmlDocument();

      xmlDocument.AppendChild(xmlDocument.CreateElement(__XMLROOTNODENAME));

      // Elements are written in the order CHECK, SERVER, TABLE, and whitespace-only values are
      // skipped. For example, Table "12" with the other two empty gives
      // <TABLEPAYTRANSACTIONPARAMETERS><TABLE>12</TABLE></TABLEPAYTRANSACTIONPARAMETERS>.
      if (string.IsNullOrWhiteSpace(Check) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("CHECK"));
        xmlDocument[__XMLROOTNODENAME]["CHECK"].InnerText = Check.ToString();
      }

      if (string.IsNullOrWhiteSpace(Server) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("SERVER"));
        xmlDocument[__XMLROOTNODENAME]["SERVER"].InnerText = Server.ToString();
      }

      if (string.IsNullOrWhiteSpace(Table) == false)
      {
        xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("TABLE"));
        xmlDocument[__XMLROOTNODENAME]["TABLE"].InnerText = Table.ToString();
      }

      // With no fields set, the result is just the empty root element.
      return xmlDocument.InnerXml;
    }

    private void LoadXml(string xmlData)
    {
      // A parse failure is swallowed. Fields keep their earlier values, so loading into a reused
      // instance can mix old and new data.
      try
      {
        XmlDocument xmlDocument = new System.Xml.XmlDocument();
        // Clearing the resolver keeps the parser from fetching external DTDs or entities.
        xmlDocument.XmlResolver = null;
        xmlDocument.InnerXml = xmlData;

        // If the root is missing or has a different name, nothing changes.
        if (xmlDocument[__XMLROOTNODENAME] == null) { return; }

        if (xmlDocument[__XMLROOTNODENAME]["CHECK"] != null)
        {
          // Backing fields are written directly, and a missing element leaves the previous value
          // in place.
          this._check = xmlDocument[__XMLROOTNODENAME]["CHECK"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["SERVER"] != null)
        {
          this._server = xmlDocument[__XMLROOTNODENAME]["SERVER"].InnerText;
        }

        if (xmlDocument[__XMLROOTNODENAME]["TABLE"] != null)
        {
          this._table = xmlDocument[__XMLROOTNODENAME]["TABLE"].InnerText;
        }
      }
      catch (Exception)
      {
      }
    }

    #endregion
  }
}
