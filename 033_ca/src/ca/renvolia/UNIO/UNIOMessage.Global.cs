/*
 * Defines the nested detail types that make up a UNIO message, and the enums they share. Each type
 * turns itself into an XML fragment and back through an XML (or Xml) property: the getter builds a
 * fresh XmlDocument and the setter parses one. A parent mostly embeds a child by appending the
 * child's XML string to its own root's InnerXml. On load, the parent hands the child element's
 * OuterXml back to the child's setter, so each type only needs to know its own root name. Loaders
 * leave a property unchanged when its element is absent, add to lists rather than replacing them,
 * and catch their own exceptions, so a failure partway through keeps whatever was read before it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.UNIO
{
	public partial class UNIOMessage : UNIOMessageBase, IDisposable
	{
		#region Constants

		/// <summary>
		/// Root element name of the whole message. UNIOMessage.GetXml, LoadXml and IsMessageType
		/// all build or match on this exact text.
		/// </summary>
		public const string __XMLROOTNODENAME = "UNIO";

		#endregion //Constants

		#region Open Protocol Message

		/// <summary>
		/// Maps application ids to names and serialises each pair as an APPLICATION element whose
		/// APPID and APPNAME attributes carry the key and the value. The list sits inside a second
		/// APPLICATIONS element nested in the first, so one entry gives
		/// &lt;APPLICATIONS&gt;&lt;APPLICATIONS&gt;&lt;APPLICATION APPID="a" APPNAME="b"
		/// /&gt;&lt;/APPLICATIONS&gt;&lt;/APPLICATIONS&gt;.
		/// </summary>
		public class ApplicationsDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "APPLICATIONS";

			#endregion //Constants

			#region Properties

			public Dictionary<string, string> ApplicationIds
			{
				get { return _applicationIds; }
				set { _applicationIds = value; }
			}

			public bool HasApplications
			{
				get
				{
					// Reads the field directly, so setting ApplicationIds to null makes this
					// throw. UNIOMessage.GetXml checks this property to decide whether to emit
					// APPLICATIONS at all.
					return _applicationIds.Count > 0;
				}
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private Dictionary<string, string> _applicationIds = new Dictionary<string, string>();

			#endregion //Data Members

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
				// Reuses the same name to create the inner list element. The doc[name][name]
				// lookups below resolve to this child, not to the root.
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				foreach (var app in this.ApplicationIds)
				{
					XmlNode appNode = doc[__XMLROOTNODENAME][__XMLROOTNODENAME].AppendChild(doc.CreateElement("APPLICATION"));
					appNode.Attributes.Append(doc.CreateAttribute("APPID"));
					appNode.Attributes["APPID"].Value = app.Key;
					appNode.Attributes.Append(doc.CreateAttribute("APPNAME"));
					appNode.Attributes["APPNAME"].Value = app.Value;
				}

				return doc.InnerXml;
			}

			/// <summary>
			/// Merges into the existing dictionary instead of clearing it first. Dictionary.Add
			/// throws on a key that is already present, and the catch then ends the loop, so
			/// entries after the first duplicate APPID are not loaded.
			/// </summary>
			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					// With no resolver, the parser does not fetch external DTDs or entities named
					// in the incoming text; every loader in these types sets this before parsing.
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME][__XMLROOTNODENAME] != null)
					{
						foreach (XmlNode app in doc[__XMLROOTNODENAME][__XMLROOTNODENAME].ChildNodes)
						{
							// A child that lacks either attribute is passed over, so no partial
							// entry with only an id or only a name is ever stored.
							if (app.Attributes["APPID"] != null && app.Attributes["APPNAME"] != null)
								this.ApplicationIds.Add(app.Attributes["APPID"].Value, app.Attributes["APPNAME"].Value);
						}
					}
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// Carries a CLASS and PACKAGE pair plus an optional EXTRAS list of typed name/value
		/// parameters, serialised in that order under EXECUTE.
		/// </summary>
		public class ExecuteDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "EXECUTE";

			#endregion //Constants

			#region Enums

			/// <summary>
			/// Written by member name rather than number; Int is stored as the text "Int", not 10,
			/// so renaming a member changes the XML while renumbering does not.
			/// </summary>
			public enum DataTypes
			{
				Undefined = 0,
				String = 1,
				Char = 2,
				Int = 10,
				Double = 11,
				Long = 12,
				Byte = 13,
				Float = 14,
				Short = 15,
				Boolean = 20,
			}

			#endregion //Enums

			#region Properties

			public string Class
			{
				get { return _class; }
				// Trimming means a null assignment throws, and values read by LoadXml lose
				// surrounding whitespace.
				set { _class = value.Trim(); }
			}

			public ExtraParameters Extras
			{
				get { return _extras; }
				set { _extras = value; }
			}

			public string Package
			{
				get { return _package; }
				set { _package = value.Trim(); }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private string _class = string.Empty;
			private ExtraParameters _extras = new ExtraParameters();
			private string _package = string.Empty;

			#endregion //Data Members

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CLASS"));
				doc[__XMLROOTNODENAME]["CLASS"].InnerText = this.Class;

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PACKAGE"));
				doc[__XMLROOTNODENAME]["PACKAGE"].InnerText = this.Package;

				// Appending to InnerXml reparses CLASS, PACKAGE and the EXTRAS text together. If
				// every extra has DataType Undefined, this still adds an empty <EXTRAS /> element.
				if (this.Extras.Count > 0)
					doc[__XMLROOTNODENAME].InnerXml += this.Extras.Xml;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME]["CLASS"] != null)
						this.Class = doc[__XMLROOTNODENAME]["CLASS"].InnerText;

					if (doc[__XMLROOTNODENAME]["PACKAGE"] != null)
						this.Package = doc[__XMLROOTNODENAME]["PACKAGE"].InnerText;

					if (doc[__XMLROOTNODENAME]["EXTRAS"] != null)
						this.Extras.Xml = doc[__XMLROOTNODENAME]["EXTRAS"].OuterXml;
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods

			#region Message Sub Objects

			/// <summary>
			/// One named, typed value serialised as EXTRA with DATATYPE, NAME and VALUE children;
			/// VALUE is kept as text whatever the declared type.
			/// </summary>
			public class ExtraParameter
			{
				#region Constants

				public const string __XMLROOTNODENAME = "EXTRA";

				#endregion //Constants

				#region Properties

				public DataTypes DataType
				{
					get { return _dataType; }
					set { _dataType = value; }
				}

				public string Name
				{
					get { return _name; }
					set { _name = value.Trim(); }
				}

				public string Value
				{
					get { return _value; }
					set { _value = value; }
				}

				public string Xml
				{
					get { return GetXml(); }
					// Trim runs before LoadXml's try block, so a null here throws to the caller
					// instead of being caught.
					set { LoadXml(value.Trim()); }
				}

				#endregion //Properties

				#region Data Members

				private DataTypes _dataType = DataTypes.Undefined;
				private string _name = string.Empty;
				private string _value = string.Empty;

				#endregion //Data Members

				#region Constructors

				public ExtraParameter() { }

				/// <summary>
				/// Goes through the property setters, so the name is trimmed and a null name
				/// throws.
				/// </summary>
				public ExtraParameter(DataTypes dataType, string name, string value) : this()
				{
					this.DataType = dataType;
					this.Name = name;
					this.Value = value;
				}

				#endregion //Constructors

				#region Public Methods

				/// <summary>
				/// Returns the serialised EXTRA element, not the name or value.
				/// </summary>
				public override string ToString()
				{
					return this.Xml;
				}

				#endregion //Public Methods

				#region Private Methods

				private string GetXml()
				{
					XmlDocument doc = new XmlDocument();
					doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DATATYPE"));
					doc[__XMLROOTNODENAME]["DATATYPE"].InnerText = this.DataType.ToString();

					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("NAME"));
					doc[__XMLROOTNODENAME]["NAME"].InnerText = this.Name;

					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VALUE"));
					doc[__XMLROOTNODENAME]["VALUE"].InnerText = this.Value;

					return doc.InnerXml;
				}

				private void LoadXml(string xmlData)
				{
					try
					{
						XmlDocument doc = new XmlDocument();
						doc.XmlResolver = null;
						doc.InnerXml = xmlData;

						if (doc[__XMLROOTNODENAME] == null)
							return;

						//Load
						if (doc[__XMLROOTNODENAME]["DATATYPE"] != null)
							this.DataType = (DataTypes)Enum.Parse(typeof(DataTypes), doc[__XMLROOTNODENAME]["DATATYPE"].InnerText);

						// Reached only if DATATYPE parsed. Enum.Parse is case-sensitive here, so
						// "int" or an unknown name such as "Decimal" throws, and the catch skips
						// NAME and VALUE, leaving both at their previous values.
						if (doc[__XMLROOTNODENAME]["NAME"] != null)
							this.Name = doc[__XMLROOTNODENAME]["NAME"].InnerText;

						if (doc[__XMLROOTNODENAME]["VALUE"] != null)
							this.Value = doc[__XMLROOTNODENAME]["VALUE"].InnerText;
					}
					catch (System.Exception ex)
					{
					}
				}

				#endregion //Private Methods
			}

			/// <summary>
			/// List of parameters that serialises as EXTRAS; its Xml setter trims first, so null
			/// throws before LoadXmlData's catch.
			/// </summary>
			public class ExtraParameters : List<ExtraParameter>
			{
				#region Constants

				public const string __XMLROOTNODENAME = "EXTRAS";

				#endregion //Constants

				#region Properties

				public string Xml
				{
					get { return GetXmlData(); }
					set { LoadXmlData(value.Trim()); }
				}

				#endregion //Properties

				#region Private Methods

				private string GetXmlData()
				{
					XmlDocument doc = new XmlDocument();
					doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

					// Parameters whose DataType is Undefined are left out, so one made with the
					// parameterless constructor and never typed vanishes from the XML.
					foreach (ExtraParameter extra in this.Where(x => x.DataType != DataTypes.Undefined))
						doc[__XMLROOTNODENAME].InnerXml += extra.Xml;

					string returnString = doc.InnerXml;
					
					return returnString;
				}

				private void LoadXmlData(string xmlData)
				{
					try
					{
						XmlDocument doc = new XmlDocument();
						doc.XmlResolver = null;
						doc.InnerXml = xmlData;

						if (doc[__XMLROOTNODENAME] == null)
							return;

						// Every child node becomes a parameter, even one that is not an EXTRA
						// element. Such an entry keeps DataType Undefined and is dropped again by
						// GetXmlData on the next write.
						foreach (XmlNode extra in doc[__XMLROOTNODENAME].ChildNodes)
							this.Add(new ExtraParameter() { Xml = extra.OuterXml });
					}
					catch { }
				}

				#endregion //Private Methods
			}

			#endregion //Message Sub Objects
		}

		/// <summary>
		/// Describes a prompt for user input: a default value, an input type, an optional special
		/// meaning, formatting, a value tag and a MESSAGE to show.
		/// </summary>
		public class InputDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "INPUT";

			#endregion //Constants

			#region Enums

			/// <summary>
			/// Written to TYPE as the number, so CardNumber goes out as 10 and NumericWhole as 1.
			/// </summary>
			public enum InputTypes
			{
				AlphaNumeric = 0,
				NumericWhole = 1,
				NumericDecimal = 2,
				Currency = 5,
				CardNumber = 10,
				Date = 20,
				CardExpirationDate = 21,
				YesNo = 30,
				EmailAddress = 40,
			}

			/// <summary>
			/// Undefined suppresses the SPECIALINPUTTYPE element altogether. Other members are
			/// written as their numbers, so Table is sent as 2.
			/// </summary>
			public enum SPECIALINPUTTYPES
			{
				Undefined = 0,
				ServerNumber = 1,
				Table = 2,
				Check = 3,
				Money = 10,
			}

			#endregion //Enums

			#region Properties

			public string Default
			{
				get { return _default; }
				set { _default = value; }
			}

			public Formatting Format
			{
				get { return _format; }
				set { _format = value; }
			}

			public string InputValueTag
			{
				get { return _inputValueTag; }
				set { _inputValueTag = value.Trim(); }
			}

			public MessageDetail Message
			{
				get { return _message; }
				set { _message = value; }
			}

			public SPECIALINPUTTYPES SpecialInputType
			{
				get { return _specialInputType; }
				set { _specialInputType = value; }
			}

			public InputTypes Type
			{
				get { return _type; }
				set { _type = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private string _default = string.Empty;
			private Formatting _format = Formatting.NONE;
			private string _inputValueTag = string.Empty;
			private MessageDetail _message = new MessageDetail();
			private SPECIALINPUTTYPES _specialInputType = SPECIALINPUTTYPES.Undefined;
			private InputTypes _type = InputTypes.AlphaNumeric;

			#endregion //Data Members

			#region Private Methods

			/// <summary>
			/// DEFAULT, FORMAT, INPUTVALUETAG and TYPE are always present. SPECIALINPUTTYPE appears
			/// only when it is defined, and MESSAGE only when it has at least one paragraph, so a
			/// message that carries just a FORMAT is not sent.
			/// </summary>
			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DEFAULT"));
				doc[__XMLROOTNODENAME]["DEFAULT"].InnerText = this.Default;

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
				doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)this.Format).ToString();

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("INPUTVALUETAG"));
				doc[__XMLROOTNODENAME]["INPUTVALUETAG"].InnerText = this.InputValueTag;

				if (this.SpecialInputType != SPECIALINPUTTYPES.Undefined)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SPECIALINPUTTYPE"));
					doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"].InnerText = ((int)this.SpecialInputType).ToString();
				}

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TYPE"));
				doc[__XMLROOTNODENAME]["TYPE"].InnerText = ((int)this.Type).ToString();

				if (this.Message.Paragraphs.Count > 0)
					doc[__XMLROOTNODENAME].InnerXml += this.Message.XML;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME]["DEFAULT"] != null)
						this.Default = doc[__XMLROOTNODENAME]["DEFAULT"].InnerText;

					// Convert.ToInt32 throws on empty or non-numeric text, which ends the load
					// here, so INPUTVALUETAG, MESSAGE, SPECIALINPUTTYPE and TYPE keep their old
					// values. The cast does not check the number, so 7 becomes an InputTypes value
					// with no name.
					if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
						this.Format = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText);

					if (doc[__XMLROOTNODENAME]["INPUTVALUETAG"] != null)
						this.InputValueTag = doc[__XMLROOTNODENAME]["INPUTVALUETAG"].InnerText;

					if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
						this.Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;

					if (doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"] != null)
						this.SpecialInputType = (SPECIALINPUTTYPES)Convert.ToInt32(doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"].InnerText);

					if (doc[__XMLROOTNODENAME]["TYPE"] != null)
						this.Type = (InputTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["TYPE"].InnerText);
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// A titled list of selectable items, with optional formatting and a type tag.
		/// </summary>
		public class MenuDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "MENU";

			#endregion //Constants

			#region Properties

			public Formatting Formatting
			{
				get { return _formatting; }
				set { _formatting = value; }
			}

			public MenuItems Items
			{
				get { return _menuItems; }
				set { _menuItems = value; }
			}

			public string MenuTypeTag
			{
				get { return _menuTypeTag; }
				// Unlike Title, the tag is stored without trimming.
				set { _menuTypeTag = value; }
			}

			public string Title
			{
				get { return _title; }
				set { _title = value.Trim(); }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private Formatting _formatting = Formatting.NONE;
			private MenuItems _menuItems = new MenuItems();
			private string _menuTypeTag = string.Empty;
			private string _title = string.Empty;

			#endregion //Data Members

			#region Private Methods

			/// <summary>
			/// Only non-blank or non-default parts are written, so an empty menu serialises as just
			/// &lt;MENU /&gt;.
			/// </summary>
			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				if (string.IsNullOrWhiteSpace(this.Title) == false)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
					doc[__XMLROOTNODENAME]["TITLE"].InnerText = this.Title;
				}

				if (this.Formatting != Formatting.NONE)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMATTING"));
					doc[__XMLROOTNODENAME]["FORMATTING"].InnerText = ((int)this.Formatting).ToString();
				}

				if (string.IsNullOrWhiteSpace(this.MenuTypeTag) == false)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("MENUTYPETAG"));
					doc[__XMLROOTNODENAME]["MENUTYPETAG"].InnerText = this.MenuTypeTag;
				}

				if (this.Items.Count > 0)
					doc[__XMLROOTNODENAME].InnerXml += this.Items.XML;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME]["FORMATTING"] != null)
						this.Formatting = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMATTING"].InnerText);

					if (doc[__XMLROOTNODENAME]["TITLE"] != null)
						this.Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;

					if (doc[__XMLROOTNODENAME]["MENUTYPETAG"] != null)
						this.MenuTypeTag = doc[__XMLROOTNODENAME]["MENUTYPETAG"].InnerText;

					// Loaded items are added after any already in the list, not in their place.
					if (doc[__XMLROOTNODENAME]["ITEMS"] != null)
						this.Items.XML = doc[__XMLROOTNODENAME]["ITEMS"].OuterXml;
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods

			#region Message Sub Objects

			/// <summary>
			/// One selectable entry. Value is what a selection reports back, and Text and Title are
			/// what is shown.
			/// </summary>
			public class MenuItem
			{
				#region Constants

				public const string __XMLROOTNODENAME = "ITEM";

				#endregion //Constants

				#region Properties

				public string Text
				{
					get { return _text; }
					set { _text = value.Trim(); }
				}

				public string Title
				{
					get { return _title; }
					set { _title = value.Trim(); }
				}

				public string Value
				{
					get { return _value; }
					set { _value = value.Trim(); }
				}

				public string XML
				{
					get { return GetXml(); }
					set { LoadXml(value); }
				}

				#endregion //Properties

				#region Data Members

				private string _text = string.Empty;
				private string _title = string.Empty;
				private string _value = string.Empty;

				#endregion //Data Members

				#region Private Methods

				/// <summary>
				/// Each of TEXT, TITLE and VALUE is omitted when blank, so a whitespace-only
				/// property reads back as the empty default.
				/// </summary>
				private string GetXml()
				{
					XmlDocument doc = new XmlDocument();
					doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

					if (string.IsNullOrWhiteSpace(this.Text) == false)
					{
						doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TEXT"));
						doc[__XMLROOTNODENAME]["TEXT"].InnerText = this.Text;
					}

					if (string.IsNullOrWhiteSpace(this.Title) == false)
					{
						doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
						doc[__XMLROOTNODENAME]["TITLE"].InnerText = this.Title;
					}

					if (string.IsNullOrWhiteSpace(this.Value) == false)
					{
						doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VALUE"));
						doc[__XMLROOTNODENAME]["VALUE"].InnerText = this.Value;
					}

					return doc.InnerXml;
				}

				private void LoadXml(string xmlData)
				{
					try
					{
						XmlDocument doc = new XmlDocument();
						doc.XmlResolver = null;
						doc.InnerXml = xmlData;

						if (doc[__XMLROOTNODENAME] == null)
							return;

						//Load
						if (doc[__XMLROOTNODENAME]["TEXT"] != null)
							this.Text = doc[__XMLROOTNODENAME]["TEXT"].InnerText;

						if (doc[__XMLROOTNODENAME]["TITLE"] != null)
							this.Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;

						if (doc[__XMLROOTNODENAME]["VALUE"] != null)
							this.Value = doc[__XMLROOTNODENAME]["VALUE"].InnerText;
					}
					catch (System.Exception ex)
					{
					}
				}

				#endregion //Private Methods
			}

			/// <summary>
			/// List of menu items that serialises as ITEMS, one ITEM element per entry, in list
			/// order.
			/// </summary>
			public class MenuItems : List<MenuItem>
			{
				#region Constants

				public const string __XMLROOTNODENAME = "ITEMS";

				#endregion //Constants

				#region Properties

				public string XML
				{
					get { return GetXml(); }
					set { LoadXml(value); }
				}

				#endregion //Properties

				#region Private Methods

				private string GetXml()
				{
					XmlDocument doc = new XmlDocument();
					doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

					foreach (MenuItem item in this)
						doc[__XMLROOTNODENAME].InnerXml += item.XML;

					return doc.InnerXml;
				}

				private void LoadXml(string xmlData)
				{
					try
					{
						XmlDocument doc = new XmlDocument();
						doc.XmlResolver = null;
						doc.InnerXml = xmlData;

						if (doc[__XMLROOTNODENAME] == null)
							return;

						// Every child node becomes a MenuItem, so a child that is not an ITEM
						// element adds an item with empty text, title and value.
						foreach (XmlNode item in doc[__XMLROOTNODENAME].ChildNodes)
							this.Add(new MenuItem() { XML = item.OuterXml });
					}
					catch (System.Exception ex)
					{
					}
				}

				#endregion //Private Methods
			}

			#endregion //Message Sub Objects
		}

		/// <summary>
		/// Wraps a single MESSAGE. Unlike InputDetail, GetXml writes it even with no paragraphs,
		/// giving &lt;DISPLAY&gt;&lt;MESSAGE /&gt;&lt;/DISPLAY&gt;.
		/// </summary>
		public class DisplayDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "DISPLAY";

			#endregion //Constants

			#region Data Members

			private MessageDetail _message = new MessageDetail();

			#endregion //Data Members

			#region Properties

			public MessageDetail Message
			{
				get { return _message; }
				set { _message = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				doc[__XMLROOTNODENAME].InnerXml += this.Message.XML;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
						this.Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// Formatted text made of PARA paragraphs. It is shared by the display, input and print
		/// details and by the top-level user message.
		/// </summary>
		public class MessageDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "MESSAGE";

			#endregion //Constants

			#region Properties

			public Formatting Format
			{
				get { return _formatting; }
				set { _formatting = value; }
			}

			public List<Paragraph> Paragraphs
			{
				get { return _paragraphs; }
				set { _paragraphs = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private Formatting _formatting = Formatting.NONE;
			private List<Paragraph> _paragraphs = new List<Paragraph>();

			#endregion //Data Members

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				// FORMAT is written as the flag integer only when some flag is set; ALIGNCENTER |
				// BOLD is 0x0404, written as 1028.
				if (this.Format != Formatting.NONE)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
					doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)this.Format).ToString();
				}

				if (this.Paragraphs.Count > 0)
				{
					foreach (Paragraph para in this.Paragraphs)
						doc[__XMLROOTNODENAME].InnerXml += para.XML;
				}

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
					{
						// The inner catch lets a bad FORMAT be ignored instead of ending the load
						// before the paragraphs.
						try { this.Format = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText); }
						catch { }
					}

					// Every PARA child node becomes a Paragraph; other children, such as the FORMAT
					// element, are skipped. Parsed paragraphs are appended to any already in the list.
					foreach (XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
						if (node.Name == Paragraph.__XMLROOTNODENAME)
							this.Paragraphs.Add(new Paragraph() { XML = node.OuterXml });
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods

			#region Message Sub Objects

			/// <summary>
			/// DisplayType is not written by GetXml or read by LoadXml, so it is lost whenever a
			/// paragraph passes through XML.
			/// </summary>
			public class Paragraph
			{
				#region Constants

				public const string __XMLROOTNODENAME = "PARA";

				#endregion //Constants

				#region Properties

				public Formatting Format
				{
					get { return _formatting; }
					set { _formatting = value; }
				}

				public MEDIATYPES DisplayType
				{
					get { return _mediaType; }
					set { _mediaType = value; }
				}

				public string Text
				{
					get { return _text; }
					set { _text = value; }
				}

				public string XML
				{
					get { return GetXml(); }
					set { LoadXml(value); }
				}

				#endregion //Properties

				#region Data Members

				private Formatting _formatting = Formatting.NONE;
				private MEDIATYPES _mediaType = MEDIATYPES.Unknown;
				private string _text = string.Empty;

				#endregion //Data Members

				#region Private Methods

				private string GetXml()
				{
					XmlDocument doc = new XmlDocument();
					doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

					if (this.Format != Formatting.NONE)
					{
						doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
						doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)this.Format).ToString();
					}

					// Whitespace-only text is omitted, so it reads back as empty.
					if (string.IsNullOrWhiteSpace(this.Text) == false)
					{
						doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TEXT"));
						doc[__XMLROOTNODENAME]["TEXT"].InnerText = this.Text;
					}

					return doc.InnerXml;
				}

				private void LoadXml(string xmlData)
				{
					try
					{
						XmlDocument doc = new XmlDocument();
						doc.XmlResolver = null;
						doc.InnerXml = xmlData;

						if (doc[__XMLROOTNODENAME] == null)
							return;

						//Load
						if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
						{
							try { this.Format = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText); }
							catch { }
						}

						// Text is stored untrimmed, unlike most string properties in these types.
						if (doc[__XMLROOTNODENAME]["TEXT"] != null)
							this.Text = doc[__XMLROOTNODENAME]["TEXT"].InnerText;
					}
					catch (System.Exception ex)
					{
					}
				}

				#endregion //Private Methods
			}

			#endregion //Message Sub Objects
		}

		/// <summary>
		/// Titled printable message. TITLE and MESSAGE are always written, even when empty.
		/// </summary>
		public class PrintDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "PRINT";

			#endregion //Constants

			#region Data Members

			private MessageDetail _message = new MessageDetail();
			private string _title = string.Empty;

			#endregion //Data Members

			#region Properties

			public MessageDetail Message
			{
				get { return _message; }
				set { _message = value; }
			}

			public string Title
			{
				get { return _title; }
				set { _title = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
				doc[__XMLROOTNODENAME]["TITLE"].InnerText = this.Title;

				doc[__XMLROOTNODENAME].InnerXml += this.Message.XML;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					// MESSAGE paragraphs are appended to any already held by the current Message.
					if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
						this.Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;

					if (doc[__XMLROOTNODENAME]["TITLE"] != null)
						this.Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// Holds PrintJob entries inside PRINTJOBS. LoadXml turns every child node into a PrintJob
		/// and appends it to the list.
		/// </summary>
		public class PrintJobsDetail : List<PrintJob>
		{
			#region Constants

			public const string __XMLROOTNODENAME = "PRINTJOBS";

			#endregion //Constants

			#region Properties

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				foreach (PrintJob pJob in this)
					doc[__XMLROOTNODENAME].InnerXml += pJob.XML;

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					foreach (XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
						this.Add(new PrintJob() { XML = node.OuterXml });
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// One print item whose PrintDetail text is carried as-is, with a type and a flag for
		/// printing after confirmation.
		/// </summary>
		public class PrintJob
		{
			#region Constants

			public const string __XMLROOTNODENAME = "PRINTJOB";

			#endregion //Constants

			#region Enums

			public enum PRINTJOBTYPES
			{
				UNDEFINED = 0,
				TEXT = 1,
				IMAGE = 2,
			}

			#endregion //Enums

			#region Properties

			public bool PrintAfterConfirm
			{
				get { return _printAfterConfirm; }
				set { _printAfterConfirm = value; }
			}

			public string PrintDetail
			{
				get { return _printDetail; }
				set { _printDetail = value; }
			}

			public PRINTJOBTYPES PrintJobType
			{
				get { return _printJobType; }
				set { _printJobType = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			private bool _printAfterConfirm = false;
			private string _printDetail = string.Empty;
			private PRINTJOBTYPES _printJobType = PRINTJOBTYPES.UNDEFINED;
			private string _title = string.Empty;

			#endregion //Data Members

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTAFTERCONFIRM"));
				// bool.ToString gives "True" or "False", and the TryParse in LoadXml accepts
				// either case.
				doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"].InnerText = this._printAfterConfirm.ToString(); 
				 
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTDETAIL"));
				doc[__XMLROOTNODENAME]["PRINTDETAIL"].InnerText = this.PrintDetail;

				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTJOBTYPE"));
				// Written by name, such as "IMAGE", and read back with a case-sensitive
				// Enum.Parse. An unrecognised name throws and leaves only the type unchanged,
				// since it is read last.
				doc[__XMLROOTNODENAME]["PRINTJOBTYPE"].InnerText = this.PrintJobType.ToString();

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					// TryParse writes false into the field when the text is not a boolean, so a
					// bad value clears a flag that was true rather than leaving it.
					if (doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"] != null)
						bool.TryParse(doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"].InnerText, out this._printAfterConfirm);

					if (doc[__XMLROOTNODENAME]["PRINTDETAIL"] != null)
						this.PrintDetail = doc[__XMLROOTNODENAME]["PRINTDETAIL"].InnerText;

					if (doc[__XMLROOTNODENAME]["PRINTJOBTYPE"] != null)
						this.PrintJobType = (PRINTJOBTYPES)Enum.Parse(typeof(PRINTJOBTYPES), doc[__XMLROOTNODENAME]["PRINTJOBTYPE"].InnerText);
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		/// <summary>
		/// The root name is mixed case, and UNIOMessage.LoadXml must look for "Transaction" with
		/// that exact casing, since XML names are case-sensitive.
		/// </summary>
		public class TransactionDetail
		{
			#region Constants

			public const string __XMLROOTNODENAME = "Transaction";

			#endregion //Constants

			#region Enums

			/// <summary>
			/// Bit flags written to CONFIGURATIONFLAGS as one integer; a value read back may hold
			/// bits with no member.
			/// </summary>
			[Flags]
			public enum TablePayConfigurationFlags : int
			{
				None = 0x00000000,
				TablePayEnabled = 0x00000001,
				Server = 0x00000080,
				Table = 0x00000100,
				Check = 0x00000200,
				CreditDebit = 0x00002000,
				Cash = 0x00004000,
				GiftCard = 0x00008000,
			}

			#endregion //Enums

			#region Properties

			public TablePayConfigurationFlags ConfigurationFlags
			{
				get { return _configurationFlags; }
				set { _configurationFlags = value; }
			}

			public bool IsTablePayTransaction
			{
				get { return _isTablePayTransaction; }
				set { _isTablePayTransaction = value; }
			}

			public ZenbeVia.ProcessorRequestParamCrDB PaymentRequest
			{
				get { return _paymentRequest; }
				set { _paymentRequest = value; }
			}

			public ZenbeVia.ProcessorResponseParam PaymentResponse
			{
				get { return _paymentResponse; }
				set { _paymentResponse = value; }
			}

			public string XML
			{
				get { return GetXml(); }
				set { LoadXml(value); }
			}

			#endregion //Properties

			#region Data Members

			/// <summary>
			/// Starts as Server alone, which is 0x80, written as 128.
			/// </summary>
			private TablePayConfigurationFlags _configurationFlags = TablePayConfigurationFlags.Server;
			private bool _isTablePayTransaction = false;
			private ZenbeVia.ProcessorRequestParamCrDB _paymentRequest = new ZenbeVia.ProcessorRequestParamCrDB();
			private ZenbeVia.ProcessorResponseParam _paymentResponse = new ZenbeVia.ProcessorResponseParam();

			#endregion //Data Members

			#region Private Methods

			private string GetXml()
			{
				XmlDocument doc = new XmlDocument();
				doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

				// The flags are written as one integer. For example, TablePayEnabled | CreditDebit
				// | Cash is 0x6001, written as 24577. None is written as 0.
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CONFIGURATIONFLAGS"));
				doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"].InnerText = ((int)this.ConfigurationFlags).ToString();

				// ISTABLEPAYTRANSACTION appears only when true, as lower-case "true". When it is
				// absent, a load leaves the flag as it was.
				if (this.IsTablePayTransaction == true)
				{
					doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ISTABLEPAYTRANSACTION"));
					doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"].InnerText = this.IsTablePayTransaction.ToString().ToLower();
				}

				// The request and response serialisers supply their own XML, appended after the
				// flags. LoadXml looks for ReqInfo and RespInfo children, so a round trip needs
				// those serialisers to produce elements with these names.
				doc[__XMLROOTNODENAME].InnerXml += this.PaymentRequest.SerializeRequest();

				doc[__XMLROOTNODENAME].InnerXml += this.PaymentResponse.SerializeResponse();

				return doc.InnerXml;
			}

			private void LoadXml(string xmlData)
			{
				try
				{
					XmlDocument doc = new XmlDocument();
					doc.XmlResolver = null;
					doc.InnerXml = xmlData;

					if (doc[__XMLROOTNODENAME] == null)
						return;

					//Load
					if (doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"] != null)
					{
						// The inner catch keeps a bad flag value from stopping the request and
						// response loads that follow.
						try { this.ConfigurationFlags = (TablePayConfigurationFlags)Convert.ToInt32(doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"].InnerText); }
						catch { }
					}

					if (doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"] != null)
						bool.TryParse(doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"].InnerText, out this._isTablePayTransaction);

					if (doc[__XMLROOTNODENAME]["ReqInfo"] != null)
						this.PaymentRequest.DeSerializeXMLRequest(doc[__XMLROOTNODENAME]["ReqInfo"].OuterXml);

					if (doc[__XMLROOTNODENAME]["RespInfo"] != null)
						this.PaymentResponse.DeSerializeXMLResponse(doc[__XMLROOTNODENAME]["RespInfo"].OuterXml);
				}
				catch (System.Exception ex)
				{
				}
			}

			#endregion //Private Methods
		}

		#endregion //Open Protocol Message

		#region Enums

		/// <summary>
		/// Written to ACTION as its number. UNIOMessage.GetXml uses it to choose which single
		/// detail section to append.
		/// </summary>
		public enum ACTIONTYPES
		{
			Undefined = 0,
			AppConfiguration = 1,
			StartAppServiceRequest = 2,
			AnnounceRequestPending = 3,
			GetRequestPending = 4,
			OptionRequest = 5,
			MenuDisplay = 10,
			MenuSelection = 11,
			InputRequest = 20,
			InputResponse = 21,
			Print = 30,
			Display = 40,
			PaymentRequest = 50,
			PaymentResponse = 51,
			SplitPayment = 55,
			BarcodeScan = 60,
			BarcodeScanResponse = 61,
			PrintReceipt = 70,
			GetReceipt = 71,
			StartTablePayTrans = 98,              
			CancelTablePayTrans = 99,
			TransComplete = 100,
			ExecuteRequest = 200,
			ExecuteResponse = 201,
			CONFIGURATION = 990,
			RESET = 999
		}

		/// <summary>
		/// Combined with |, and each detail writes the total as a decimal integer; FONT_LARGE alone
		/// is 0x10000, written as 65536.
		/// </summary>
		[Flags]
		public enum Formatting
		{
			NONE = 0x0000,
			ALIGNLEFT = 0x0001,
			ALIGNRIGHT = 0x0002,
			ALIGNCENTER = 0x0004,
			ALIGNJUSTIFY = 0x0008,
			BOLD = 0x0400,
			UNDERLINE = 0x0800,
			ITALIC = 0x1000,
			FONT_XSMALL = 0x4000,
			FONT_SMALL = 0x8000,
			FONT_LARGE = 0x10000,
			FONT_XLARGE = 0x20000,
		}

		/// <summary>
		/// Not marked [Flags]: Video (3) equals Image | Audio numerically, so a combination could
		/// not be told apart from Video.
		/// </summary>
		public enum MEDIATYPES
		{
			Unknown = 0,
			Image = 0x01,
			Audio = 0x02,
			Video = 0x03,
		}

		/// <summary>
		/// Written to RESULTTYPE as its number; POSERROR is 0x63, sent as 99.
		/// </summary>
		public enum ResultTypes
		{
			OK = 0x00,
			CANCEL = 0x01,
			INUSE = 0x02,
			ERROR = 0x03,
			INVALID = 0x04,
			POSERROR = 0x63,
		}

		#endregion //Enums
	}
}
