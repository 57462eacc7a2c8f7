/*
 * Carries the check, server and table strings of a TablePay transaction and converts them to and
 * from a small XML fragment through the XML property. Reading XML builds a fresh document on every
 * call. Writing XML parses the text and copies over only the elements that are present, so fields
 * without a matching element keep their current values.
 */
using System;
using System.Xml;

#region Version_5.25.2 (Renvolia_20190123)
namespace ca.renvolia.UNIO
{
	public class TablePayTransactionParameters 
	{

		public const string __XMLROOTNODENAME = "TABLEPAYTRANSACTIONPARAMETERS";

		private string _check = string.Empty;
		private string _server = string.Empty;
		private string _table = string.Empty;

        public TablePayTransactionParameters()
        {
        }

		public string Check
		{
			get
			{
				return this._check;
			}
			set
			{
				this._check = value;
			}
		}

		public string Server
		{
			get
			{
				return this._server;
			}
			set
			{
				this._server = value;
			}
		}

		public string Table
		{
			get
			{
				return this._table;
			}
			set
			{
				this._table = value;
			}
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

		private string GetXml()
		{
			XmlDocument doc = new XmlDocument();

			doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

			// Blank or whitespace-only values get no element at all, so an object whose fields are
			// all empty serializes to just an empty TABLEPAYTRANSACTIONPARAMETERS root element.
			if (!string.IsNullOrWhiteSpace(this.Check))
			{
				// CHECK
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CHECK"));
				doc[__XMLROOTNODENAME]["CHECK"].InnerText = this.Check.ToString();
			}

			if (!string.IsNullOrWhiteSpace(this.Server))
			{
				// SERVER
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SERVER"));
				doc[__XMLROOTNODENAME]["SERVER"].InnerText = this.Server.ToString();
			}

			if (!string.IsNullOrWhiteSpace(this.Table))
			{
				// TABLE
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TABLE"));
				doc[__XMLROOTNODENAME]["TABLE"].InnerText = this.Table.ToString();
			}

			return doc.InnerXml;
		}

		private void LoadXml(string xmlData)
		{
			try
			{
				XmlDocument doc = new XmlDocument();

				doc.InnerXml = xmlData;

				// Text without this root element, or text that fails to parse and lands in the
				// empty catch below, leaves all three fields exactly as they were before the
				// assignment.
				if (doc[__XMLROOTNODENAME] == null)
					return;

				if (doc[__XMLROOTNODENAME]["CHECK"] != null)
					this._check = doc[__XMLROOTNODENAME]["CHECK"].InnerText;

				if (doc[__XMLROOTNODENAME]["SERVER"] != null)
					this._server = doc[__XMLROOTNODENAME]["SERVER"].InnerText;

				if (doc[__XMLROOTNODENAME]["TABLE"] != null)
					this._table = doc[__XMLROOTNODENAME]["TABLE"].InnerText;
			}
			catch (Exception)
			{
			}
		}
	}
}
#endregion
