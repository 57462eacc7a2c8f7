/*
 * Holds processor runtime settings plus a set of one-shot update requests, and converts both to
 * and from a single XML element whose attributes carry the values. ProcessorRuntimeConfiguration
 * writes an attribute only for a flag that is true. ProcessorRuntimeConfigurationUpdate writes
 * most values only when their paired Has flag is set, so a missing attribute means "not requested"
 * rather than false. The update class builds its XML by serializing the base settings first,
 * copying those attributes onto its own root, and then appending its own. Loading goes the other
 * way: the same text goes to the base loader, and then the update attributes are read through the
 * Set methods. Both loaders swallow parse and conversion errors, so a bad value stops loading part
 * way and leaves the earlier attributes applied.
 */
using System;
using System.Xml;

namespace ZenbeVia
{
    /// <summary>
    /// Runtime switches for the processor. The Xml property is the only conversion path here, and
    /// loading never resets a property whose attribute is missing, so a reused instance keeps its
    /// older values.
    /// </summary>
    [Serializable]
    public class ProcessorRuntimeConfiguration
    {
        /// <summary>
        /// Root element name written by GetXml. LoadXml does not check it and reads whatever single
        /// top-level node the text has, which is how the update class can pass text with its own
        /// root to this loader.
        /// </summary>
        public const string __XMLROOTNODENAME = "ProcessorRuntimeConfiguration";

        /// <summary>
        /// These fields are internal, so code in the same assembly can also reach them directly;
        /// the properties below add no checks, so either route has the same effect.
        /// </summary>
        internal bool _enableQuanedorProcessorOptions;
        internal bool _enableGiftCardOptions;
        internal bool _isStandaloneInstall;
        internal bool _manualCardEntryMode;
        internal bool _useOffline;
        /// <summary>
        /// Written to XML only while _manualCardEntryMode is true, and read back only when the
        /// UseManualCardEntryMode attribute is present.
        /// </summary>
        internal string _manualCardEntryModeForRegisterId = string.Empty;
        /// <summary>
        /// Paired with _useOffline the same way: it is written only while offline mode is on, and
        /// read only when the UseOfflineMode attribute is present.
        /// </summary>
        internal string _offlineAuthorizationNumber = string.Empty;

        public bool EnableQuanedorProcessorOptions
        {
            get { return this._enableQuanedorProcessorOptions; }
            set { this._enableQuanedorProcessorOptions = value; }
        }

        public bool EnableGiftCardOptions
        {
            get { return this._enableGiftCardOptions; }
            set { this._enableGiftCardOptions = value; }
        }

        public bool IsStandaloneInstall
        {
            get { return this._isStandaloneInstall; }
            set { this._isStandaloneInstall = value; }
        }

        public string ManualCardEntryModeForRegisterId
        {
            get { return this._manualCardEntryModeForRegisterId; }
            set { this._manualCardEntryModeForRegisterId = value; }
        }

        public string OfflineAuthorizationNumber
        {
            get { return this._offlineAuthorizationNumber; }
            set { this._offlineAuthorizationNumber = value; }
        }

        public bool UseOfflineMode
        {
            get { return this._useOffline; }
            set { this._useOffline = value; }
        }

        public bool UseManualCardEntryMode
        {
            get { return this._manualCardEntryMode; }
            set { this._manualCardEntryMode = value; }
        }

        /// <summary>
        /// Reading builds fresh XML from the current fields every time. Assigning parses the text
        /// and merges it into the current values rather than replacing them.
        /// </summary>
        public string Xml
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Builds one root element and adds one attribute per true flag, written as "True" by
        /// bool.ToString. False flags are left out, so with every flag false the result is just the
        /// empty root element.
        /// </summary>
        private string GetXml()
        {
            var xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            if (_enableQuanedorProcessorOptions)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              "EnableQuanedorProcessorOptions"));
                xmlDoc[__XMLROOTNODENAME].Attributes["EnableQuanedorProcessorOptions"].Value =
                    EnableQuanedorProcessorOptions.ToString();
            }

            if (_enableGiftCardOptions)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("EnableGiftCardOptions"));
                xmlDoc[__XMLROOTNODENAME].Attributes["EnableGiftCardOptions"].Value =
                    EnableGiftCardOptions.ToString();
            }

            if (_isStandaloneInstall)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("IsStandaloneInstall"));
                xmlDoc[__XMLROOTNODENAME].Attributes["IsStandaloneInstall"].Value =
                    IsStandaloneInstall.ToString();
            }

            // The register id travels with manual mode: it is written only when manual mode is on,
            // even if it holds a value while the mode is off.
            if (_manualCardEntryMode)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("UseManualCardEntryMode"));
                xmlDoc[__XMLROOTNODENAME].Attributes["UseManualCardEntryMode"].Value =
                    UseManualCardEntryMode.ToString();

                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              "ManualCardEntryModeForRegisterId"));
                xmlDoc[__XMLROOTNODENAME].Attributes["ManualCardEntryModeForRegisterId"].Value =
                    ManualCardEntryModeForRegisterId.ToString();
            }

            // Offline mode and its authorization number are paired the same way, so the number is
            // dropped from the output whenever offline mode is off.
            if (_useOffline)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("UseOfflineMode"));
                xmlDoc[__XMLROOTNODENAME].Attributes["UseOfflineMode"].Value = UseOfflineMode.ToString();

                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              "OfflineAuthorizationNumber"));
                xmlDoc[__XMLROOTNODENAME].Attributes["OfflineAuthorizationNumber"].Value =
                    OfflineAuthorizationNumber.ToString();
            }

            // InnerXml carries no XML declaration, so the text is the bare element, e.g.
            // <ProcessorRuntimeConfiguration UseOfflineMode="True"
            // OfflineAuthorizationNumber="123" />, which is also what LoadXml needs to see a
            // single top-level node.
            return (xmlDoc.InnerXml);
        }

        /// <summary>
        /// Parses the text and copies each recognized attribute into its property. A missing
        /// attribute leaves its property as it was, so the result is a merge, not a reset.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            // Any exception, including malformed XML or a bad boolean, ends the load early without
            // signalling the caller.
            try
            {
                var xmlDoc = new XmlDocument();
                // With the resolver cleared, external resources such as DTDs or external entities
                // are not fetched while parsing.
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xmlData;

                // Exactly one top-level node is required. An XML declaration or a comment before
                // the root makes the count two, and the whole load is skipped silently. The root's
                // name is not checked.
                if (xmlDoc.ChildNodes.Count != 1)
                {
                    return;
                }

                var xmlDocumentNode = xmlDoc.ChildNodes[0];

                if (xmlDocumentNode.Attributes["EnableQuanedorProcessorOptions"] != null)
                {
                    // Convert.ToBoolean accepts "True" or "False" in any case, with surrounding
                    // whitespace. Anything else throws FormatException, which the catch swallows,
                    // so the attributes already handled stay applied and the later ones are never
                    // read.
                    EnableQuanedorProcessorOptions = Convert.ToBoolean(
                        xmlDocumentNode.Attributes["EnableQuanedorProcessorOptions"].Value);
                }

                if (xmlDocumentNode.Attributes["EnableGiftCardOptions"] != null)
                {
                    EnableGiftCardOptions = Convert.ToBoolean(
                        xmlDocumentNode.Attributes["EnableGiftCardOptions"].Value);
                }

                if (xmlDocumentNode.Attributes["IsStandaloneInstall"] != null)
                {
                    IsStandaloneInstall = Convert.ToBoolean(
                        xmlDocumentNode.Attributes["IsStandaloneInstall"].Value);
                }

                if (xmlDocumentNode.Attributes["UseManualCardEntryMode"] != null)
                {
                    UseManualCardEntryMode = Convert.ToBoolean(
                        xmlDocumentNode.Attributes["UseManualCardEntryMode"].Value);

                    // The register id is read only inside this block, so it is ignored unless
                    // UseManualCardEntryMode is also present, whatever that attribute's value is.
                    if (xmlDocumentNode.Attributes["ManualCardEntryModeForRegisterId"] != null)
                    {
                        ManualCardEntryModeForRegisterId =
                            xmlDocumentNode.Attributes["ManualCardEntryModeForRegisterId"].Value;
                    }
                }

                if (xmlDocumentNode.Attributes["UseOfflineMode"] != null)
                {
                    UseOfflineMode = Convert.ToBoolean(xmlDocumentNode.Attributes["UseOfflineMode"].Value);

                    // Likewise, the authorization number is read only when UseOfflineMode is
                    // present, even if that attribute is "False".
                    if (xmlDocumentNode.Attributes["OfflineAuthorizationNumber"] != null)
                    {
                        OfflineAuthorizationNumber =
                            xmlDocumentNode.Attributes["OfflineAuthorizationNumber"].Value;
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }

    /// <summary>
    /// Carries one-shot requests and setting changes on top of the base settings. Each request has
    /// a Has flag, and GetXml emits only the items whose flag is set, so a value assigned through
    /// its property alone, without the flag, is not sent.
    /// </summary>
    [Serializable]
    public class ProcessorRuntimeConfigurationUpdate : ProcessorRuntimeConfiguration
    {
        /// <summary>
        /// Hides the base root name. Inside this class the name means the update root, while the
        /// base class's own GetXml still writes the base name; that is why GetXml below re-parses
        /// the base output and copies its attributes across.
        /// </summary>
        public const string __XMLROOTNODENAME = "ProcessorRuntimeConfigurationUpdate";

        /// <summary>
        /// Attribute names shared by GetXml and LoadXml. Four of them, OfflineAuthorizationNumber,
        /// UseOfflineMode, UseManualCardEntryMode and ManualCardEntryModeForRegisterId, match names
        /// the base class also reads and writes.
        /// </summary>
        public const string __PARAMETER_AUTHCODE = "AuthCode";
        public const string __PARAMETER_CLOSEBATCHFORALLTERMINALS = "CloseBatchForAllTerminals";
        public const string __PARAMETER_CLOSEBATCHFORREGISTERID = "CloseBatchForRegisterId";
        public const string __PARAMETER_CLOSEBATCHFORTERMINALID = "CloseBatchForTerminalId";
        public const string __PARAMETER_CUSTOMTRANSACTIONCOMMAND = "CustomTransactionCommand";
        public const string __PARAMETER_GETCONFIGURATION = "GetConfiguration";
        public const string __PARAMETER_GETLASTRENVOLIATRANSACTION = "GetLastRenvoliaTransaction";
        public const string __PARAMETER_GETLASTTERMINALTRANSACTION = "GetLastTerminalTransaction";
        public const string __PARAMETER_GETTERMINALIDS = "GetTerminalIds";
        public const string __PARAMETER_LASTRECEIPTFORREGISTERID = "LastReceiptForRegisterId";
        public const string __PARAMETER_LOCATIONID = "LocationId";
        public const string __PARAMETER_OFFLINEAUTHORIZATIONNUMBER = "OfflineAuthorizationNumber";
        public const string __PARAMETER_REFUNDAUTHORIZATIONCODE = "RefundAuthorizationCode";
        public const string __PARAMETER_REGISTERID = "RegisterId";
        public const string __PARAMETER_TERMINALID = "TerminalId";
        public const string __PARAMETER_TIPAMOUNT = "TipAmount";
        public const string __PARAMETER_USEOFFLINEMODE = "UseOfflineMode";
        public const string __PARAMETER_USEMANUALCARDENTRYMODE = "UseManualCardEntryMode";
        public const string __PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID = "ManualCardEntryModeForRegisterId";
        public const string __PARAMETER_VOIDLASTTERMINALTRANSACTION = "VoidLastTerminalTransaction";

        /// <summary>
        /// _getConfiguration and _getTerminalIds hold request values; the _has fields below record
        /// whether each item is written at all.
        /// </summary>
        private bool _getConfiguration;
        private bool _getTerminalIds;
        private bool _hasAuthCode;
        private bool _hasCloseBatchAllTerminals;
        private bool _hasCloseBatchForRegisterId;
        private bool _hasCloseBatchForTerminalId;
        private bool _hasCustomTransactionCommand;
        private bool _hasGetConfiguration;
        private bool _hasGetLastRenvoliaTransaction;
        private bool _hasGetLastReceipt;
        private bool _hasGetLastTerminalTransaction;
        private bool _hasGetTerminalIds;
        private bool _hasLastReceiptForRegisterId;
        private bool _hasManualCardEntryModeForRegisterId;
        private bool _hasOfflineAuthorizationNumberUpdate;
        private bool _hasRefundAuthorizationCode;
        private bool _hasTipAmount;
        private bool _hasUseOfflineUpdate;
        private bool _hasUseManualCardEntryModeUpdate;
        private bool _hasVoidLastTerminalTransaction;
        /// <summary>
        /// Written with the current culture's decimal format and parsed back the same way in
        /// LoadXml.
        /// </summary>
        private decimal _tipAmount;
        private string _authCode = string.Empty;
        private string _customTransactionCommand = string.Empty;
        private string _closeBatchForRegisterId = string.Empty;
        private string _closeBatchForTerminalId = string.Empty;
        private string _lastReceiptForRegisterId = string.Empty;
        private string _locationId = string.Empty;
        private string _refundAuthorizationCode = string.Empty;
        private string _registerId = string.Empty;
        private string _terminalId = string.Empty;

        /// <summary>
        /// The setter trims, so assigning null throws NullReferenceException. LocationId,
        /// RegisterId and RefundAuthorizationCode trim the same way.
        /// </summary>
        public string AuthCode
        {
            get { return this._authCode; }
            set { this._authCode = value.Trim(); }
        }

        public string CloseBatchForRegisterId
        {
            get { return _closeBatchForRegisterId; }
            set { _closeBatchForRegisterId = value; }
        }

        public string CloseBatchForTerminalId
        {
            get { return _closeBatchForTerminalId; }
            set { _closeBatchForTerminalId = value; }
        }

        public string CustomTransactionCommand
        {
            get { return this._customTransactionCommand; }
            set { this._customTransactionCommand = value; }
        }

        public bool GetConfiguration
        {
            get { return _getConfiguration; }
            set { _getConfiguration = value; }
        }

        public bool GetTerminalIds
        {
            get { return _getTerminalIds; }
            set { _getTerminalIds = value; }
        }

        public bool HasAuthCode
        {
            get { return this._hasAuthCode; }
            set { this._hasAuthCode = value; }
        }

        /// <summary>
        /// Serves as both flag and value: no separate field holds the request, and GetXml writes
        /// this flag's own value as the attribute.
        /// </summary>
        public bool HasCloseBatchForAllTerminals
        {
            get { return _hasCloseBatchAllTerminals; }
            set { _hasCloseBatchAllTerminals = value; }
        }

        public bool HasCloseBatchForRegisterId
        {
            get { return this._hasCloseBatchForRegisterId; }
            set { this._hasCloseBatchForRegisterId = value; }
        }

        public bool HasCloseBatchForTerminalId
        {
            get { return this._hasCloseBatchForTerminalId; }
            set { this._hasCloseBatchForTerminalId = value; }
        }

        public bool HasCustomTransactionCommand
        {
            get { return this._hasCustomTransactionCommand; }
            set { this._hasCustomTransactionCommand = value; }
        }

        public bool HasGetConfiguration
        {
            get { return this._hasGetConfiguration; }
            set { this._hasGetConfiguration = value; }
        }

        public bool HasGetLastRenvoliaTransaction
        {
            get { return this._hasGetLastRenvoliaTransaction; }
            set { this._hasGetLastRenvoliaTransaction = value; }
        }

        public bool HasGetLastReceipt
        {
            get { return this._hasGetLastReceipt; }
            set { this._hasGetLastReceipt = value; }
        }

        public bool HasGetLastTerminalTransaction
        {
            get { return this._hasGetLastTerminalTransaction; }
            set { this._hasGetLastTerminalTransaction = value; }
        }

        public bool HasGetTerminalIds
        {
            get { return this._hasGetTerminalIds; }
            set { this._hasGetTerminalIds = value; }
        }

        public bool HasLastReceiptForRegisterId
        {
            get { return this._hasLastReceiptForRegisterId; }
            set { this._hasLastReceiptForRegisterId = value; }
        }

        public bool HasManualEntryModeForRegisterIdUpdate
        {
            get { return this._hasManualCardEntryModeForRegisterId; }
            set { this._hasManualCardEntryModeForRegisterId = value; }
        }

        public bool HasOfflineAuthorizationNumberUpdate
        {
            get { return this._hasOfflineAuthorizationNumberUpdate; }
            set { this._hasOfflineAuthorizationNumberUpdate = value; }
        }

        public bool HasRefundAuthCode
        {
            get { return this._hasRefundAuthorizationCode; }
            set { this._hasRefundAuthorizationCode = value; }
        }

        public bool HasTipAmount
        {
            get { return this._hasTipAmount; }
            set { this._hasTipAmount = value; }
        }

        public bool HasUseOfflineUpdate
        {
            get { return this._hasUseOfflineUpdate; }
            set { this._hasUseOfflineUpdate = value; }
        }

        public bool HasUseManualCardEntryModeUpdate
        {
            get { return this._hasUseManualCardEntryModeUpdate; }
            set { this._hasUseManualCardEntryModeUpdate = value; }
        }

        public bool HasVoidLastTerminalTransaction
        {
            get { return this._hasVoidLastTerminalTransaction; }
            set { this._hasVoidLastTerminalTransaction = value; }
        }

        public string LastReceiptForRegisterId
        {
            get { return this._lastReceiptForRegisterId; }
            set { this._lastReceiptForRegisterId = value; }
        }

        public string LocationId
        {
            get { return _locationId; }
            set { _locationId = value.Trim(); }
        }

        public string RegisterId
        {
            get { return this._registerId; }
            set { this._registerId = value.Trim(); }
        }

        public string TerminalId
        {
            get { return _terminalId; }
            set { _terminalId = value; }
        }

        public decimal TipAmount
        {
            get { return this._tipAmount; }
            set { this._tipAmount = value; }
        }

        public string RefundAuthorizationCode
        {
            get { return this._refundAuthorizationCode; }
            set { this._refundAuthorizationCode = value.Trim(); }
        }

        /// <summary>
        /// Hides the base Xml, so which one runs depends on the static type. Through a base-typed
        /// reference, reading yields only base attributes under the base root, and assigning skips
        /// every update field.
        /// </summary>
        public new string Xml
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        public ProcessorRuntimeConfigurationUpdate()
        {
        }

        /// <summary>
        /// Loads through the hiding Xml setter, so both base and update attributes are read. On bad
        /// input the object stays at its defaults or is only partly filled.
        /// </summary>
        public ProcessorRuntimeConfigurationUpdate(string xmlData)
            : this()
        {
            Xml = xmlData;
        }

        /// <summary>
        /// The flag follows the trimmed value: "  " becomes "" and leaves HasAuthCode false, so a
        /// blank code is not written. A call with a blank code also clears a flag that was already
        /// true.
        /// </summary>
        public void SetAuthCode(string authCode)
        {
            AuthCode = authCode;

            _hasAuthCode = string.IsNullOrWhiteSpace(AuthCode) == false;
        }

        /// <summary>
        /// Stores the id as given, untrimmed, and sets the flag even when the id is blank.
        /// </summary>
        public void SetCloseBatchForRegisterId(string registerId)
        {
            _closeBatchForRegisterId = registerId;
            _hasCloseBatchForRegisterId = true;
        }

        public void SetCloseBatchForTerminalId(string terminalId)
        {
            _closeBatchForTerminalId = terminalId;
            _hasCloseBatchForTerminalId = true;
        }

        /// <summary>
        /// The flag is raised for any command, including an empty one.
        /// </summary>
        public void SetCustomTransactionCommand(string command)
        {
            _customTransactionCommand = command;
            HasCustomTransactionCommand = true;
        }

        /// <summary>
        /// Goes through the base property, so the number also lands in the base field. GetXml can
        /// therefore write it twice, once from the base copy while offline mode is on and once from
        /// this flag; the later write replaces the earlier one.
        /// </summary>
        public void SetOfflineAuthorizationNumber(string authorizationNumber)
        {
            OfflineAuthorizationNumber = authorizationNumber;
            HasOfflineAuthorizationNumberUpdate = true;
        }

        public void SetGetConfiguration(bool getConfiguration)
        {
            GetConfiguration = getConfiguration;
            HasGetConfiguration = true;
        }

        /// <summary>
        /// LocationId and RegisterId are shared with SetGetLastTerminalTransaction and
        /// SetVoidLastTerminalTransaction. Calling several of these keeps only the last pair, while
        /// the flags from the earlier calls stay set.
        /// </summary>
        public void SetGetLastRenvoliaTransaction(string locationId, string registerId)
        {
            HasGetLastRenvoliaTransaction = true;
            LocationId = locationId;
            RegisterId = registerId;
        }

        /// <summary>
        /// Sets HasGetLastReceipt, but LoadXml restores the same attribute through
        /// SetLastReceiptForRegisterId. After a round trip, HasLastReceiptForRegisterId is true
        /// instead; GetXml writes the attribute for either flag.
        /// </summary>
        public void SetGetLastReceiptForRegisterId(string registerId)
        {
            HasGetLastReceipt = true;
            LastReceiptForRegisterId = registerId;
        }

        public void SetGetLastTerminalTransaction(string locationId, string registerId)
        {
            HasGetLastTerminalTransaction = true;
            LocationId = locationId;
            RegisterId = registerId;
        }

        public void SetGetTerminalIds(bool getTerminalIds)
        {
            GetTerminalIds = getTerminalIds;
            HasGetTerminalIds = true;
        }

        public void SetLastReceiptForRegisterId(string registerId)
        {
            LastReceiptForRegisterId = registerId;
            HasLastReceiptForRegisterId = true;
        }

        /// <summary>
        /// A blank id turns manual entry on and any non-blank id turns it off, and both paths mark
        /// the mode as updated. Example: "R7" stores R7 and sets UseManualCardEntryMode to false,
        /// while "" or "  " sets it to true.
        /// </summary>
        public void SetManualEntryModeForRegisterId(string registerId)
        {
            ManualCardEntryModeForRegisterId = registerId;
            HasManualEntryModeForRegisterIdUpdate = true;
            if (string.IsNullOrWhiteSpace(registerId))
            {
                UseManualCardEntryMode = true;
                HasUseManualCardEntryModeUpdate = true;
            }
            else
            {
                UseManualCardEntryMode = false;
                HasUseManualCardEntryModeUpdate = true;
            }
        }

        /// <summary>
        /// The flag is set before the trimming setter runs, so a null code throws with the flag
        /// already true.
        /// </summary>
        public void SetRefundAuthorizationCode(string authorizationCode)
        {
            _hasRefundAuthorizationCode = true;
            RefundAuthorizationCode = authorizationCode;
        }

        /// <summary>
        /// Any amount, including zero or a negative one, marks the tip as present.
        /// </summary>
        public void SetTipAmount(decimal tipAmount)
        {
            _hasTipAmount = true;
            TipAmount = tipAmount;
        }

        public void SetUseManualCardEntryMode(bool useManualCardEntryMode)
        {
            UseManualCardEntryMode = useManualCardEntryMode;
            HasUseManualCardEntryModeUpdate = true;
        }

        public void SetUseOfflineMode(bool useOffline)
        {
            UseOfflineMode = useOffline;
            HasUseOfflineUpdate = true;
        }

        /// <summary>
        /// Also sets TerminalId, which has no flag of its own and is written whenever it is
        /// non-blank, so it stays in later output until it is overwritten.
        /// </summary>
        public void SetVoidLastTerminalTransaction(string locationId, string registerId, string terminalId)
        {
            HasVoidLastTerminalTransaction = true;
            LocationId = locationId;
            RegisterId = registerId;
            TerminalId = terminalId;
        }

        /// <summary>
        /// Only raises the flag. The flag is cleared only through the property setter or by loading
        /// a "False" value.
        /// </summary>
        public void TriggerBatchCloseForAllTerminals()
        {
            HasCloseBatchForAllTerminals = true;
        }

        /// <summary>
        /// Has the same effect as SetCloseBatchForTerminalId.
        /// </summary>
        public void TriggerCloseBatchForTerminal(string terminalId)
        {
            CloseBatchForTerminalId = terminalId;
            HasCloseBatchForTerminalId = true;
        }

        /// <summary>
        /// Serializes the base settings through base.Xml, copies them onto the update root, and
        /// then appends each requested update. Example: after SetUseOfflineMode(true) and
        /// SetTipAmount(5), the output carries UseOfflineMode="True", an empty
        /// OfflineAuthorizationNumber from the base copy, and TipAmount="5", each exactly once.
        /// </summary>
        internal string GetXml()
        {
            var xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            var tempXmlDoc = new XmlDocument();
            // base.Xml runs the base class's own private GetXml, which writes the base root name,
            // so its text is parsed again to lift the attributes onto this root.
            tempXmlDoc.InnerXml = base.Xml;

            // Base output is a single element, so this check holds. Its attributes are copied by
            // name and value, and any child nodes are appended as raw XML.
            if (tempXmlDoc.ChildNodes.Count == 1)
            {
                foreach (XmlAttribute xmlAttribute in tempXmlDoc.ChildNodes[0].Attributes)
                {
                    xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(xmlAttribute.Name));
                    xmlDoc[__XMLROOTNODENAME].Attributes[xmlAttribute.Name].Value = xmlAttribute.Value;
                }

                if (tempXmlDoc.ChildNodes[0].ChildNodes.Count > 0)
                {
                    foreach (XmlNode xmlChildNode in tempXmlDoc.ChildNodes[0].ChildNodes)
                    {
                        xmlDoc[__XMLROOTNODENAME].InnerXml += xmlChildNode.OuterXml;
                    }
                }
            }

            if (HasAuthCode)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_AUTHCODE));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_AUTHCODE].Value = AuthCode;
            }

            if (HasCustomTransactionCommand)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_CUSTOMTRANSACTIONCOMMAND));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CUSTOMTRANSACTIONCOMMAND].Value =
                    CustomTransactionCommand;
            }

            if (HasCloseBatchForRegisterId)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_CLOSEBATCHFORREGISTERID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORREGISTERID].Value =
                    CloseBatchForRegisterId.ToString();
            }

            if (HasCloseBatchForTerminalId)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_CLOSEBATCHFORTERMINALID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORTERMINALID].Value =
                    CloseBatchForTerminalId.ToString();
            }

            // Written as the flag's own value, which is always "True" here because the block runs
            // only when the flag is true. The get-last and void requests follow the same pattern.
            if (HasCloseBatchForAllTerminals)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_CLOSEBATCHFORALLTERMINALS));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORALLTERMINALS].Value =
                    HasCloseBatchForAllTerminals.ToString();
            }

            if (HasGetConfiguration)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETCONFIGURATION));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETCONFIGURATION].Value =
                    GetConfiguration.ToString();
            }

            if (HasGetTerminalIds)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETTERMINALIDS));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETTERMINALIDS].Value =
                    GetTerminalIds.ToString();
            }

            // Either flag writes the same single attribute, taking its value from
            // LastReceiptForRegisterId.
            if (HasGetLastReceipt || HasLastReceiptForRegisterId)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                    __PARAMETER_LASTRECEIPTFORREGISTERID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LASTRECEIPTFORREGISTERID].Value =
                    LastReceiptForRegisterId;
            }

            // This name and the three manual-mode and offline names below may already exist from
            // the base copy. XmlAttributeCollection.Append removes an existing attribute with the
            // same name before adding, so each ends up once, with the value written here.
            if (HasUseOfflineUpdate)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_USEOFFLINEMODE));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEOFFLINEMODE].Value =
                    UseOfflineMode.ToString();
            }

            if (HasUseManualCardEntryModeUpdate)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_USEMANUALCARDENTRYMODE));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODE].Value =
                    UseManualCardEntryMode.ToString();
            }

            if (HasManualEntryModeForRegisterIdUpdate)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID].Value =
                    ManualCardEntryModeForRegisterId;
            }

            if (HasOfflineAuthorizationNumberUpdate)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_OFFLINEAUTHORIZATIONNUMBER));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_OFFLINEAUTHORIZATIONNUMBER].Value =
                    OfflineAuthorizationNumber;
            }

            if (HasRefundAuthCode)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_REFUNDAUTHORIZATIONCODE));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REFUNDAUTHORIZATIONCODE].Value =
                    RefundAuthorizationCode;
            }

            if (HasGetLastRenvoliaTransaction)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_GETLASTRENVOLIATRANSACTION));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTRENVOLIATRANSACTION].Value =
                    HasGetLastRenvoliaTransaction.ToString();
            }

            if (HasGetLastTerminalTransaction)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_GETLASTTERMINALTRANSACTION));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTTERMINALTRANSACTION].Value =
                    HasGetLastTerminalTransaction.ToString();
            }

            // LocationId and RegisterId have no Has flag and are written whenever non-blank.
            if (string.IsNullOrWhiteSpace(LocationId) == false)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_LOCATIONID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LOCATIONID].Value = LocationId;
            }

            if (string.IsNullOrWhiteSpace(RegisterId) == false)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_REGISTERID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REGISTERID].Value = RegisterId;
            }

            // TerminalId follows the same rule as the two values above, so it is written even
            // without a void request if it was set directly or loaded.
            if (string.IsNullOrWhiteSpace(TerminalId) == false)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_TERMINALID));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TERMINALID].Value = TerminalId;
            }

            if (HasTipAmount)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_TIPAMOUNT));
                // decimal.ToString uses the current culture, so 2.5 may be written as "2,5".
                // LoadXml parses with the current culture too, so the text only round-trips
                // between matching cultures.
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TIPAMOUNT].Value = TipAmount.ToString();
            }

            if (HasVoidLastTerminalTransaction)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute(
                                                              __PARAMETER_VOIDLASTTERMINALTRANSACTION));
                xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_VOIDLASTTERMINALTRANSACTION].Value =
                    HasVoidLastTerminalTransaction.ToString();
            }

            return (xmlDoc.InnerXml);
        }

        /// <summary>
        /// Requires a root with this class's name; otherwise nothing is loaded, not even the base
        /// settings. The same text is then handed to the base loader, and the update attributes are
        /// read through the Set methods so that their Has flags are raised.
        /// </summary>
        internal void LoadXml(string xmlData)
        {
            try
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xmlData;

                if (xmlDoc[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                // The base loader needs exactly one top-level node. Text with an XML declaration
                // therefore passes the check above but loads no base settings, while the update
                // attributes below still load. Base attributes are read from this root because the
                // base loader ignores the root name.
                base.Xml = xmlData;

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_AUTHCODE] != null)
                {
                    // Going through SetAuthCode means an empty attribute leaves HasAuthCode false,
                    // so it is not written again.
                    SetAuthCode(xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_AUTHCODE].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CUSTOMTRANSACTIONCOMMAND] != null)
                {
                    SetCustomTransactionCommand(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CUSTOMTRANSACTIONCOMMAND].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORREGISTERID] != null)
                {
                    SetCloseBatchForRegisterId(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORREGISTERID].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORTERMINALID] != null)
                {
                    SetCloseBatchForTerminalId(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORTERMINALID].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORALLTERMINALS] != null)
                {
                    // These request flags have no Set method and are assigned directly, so a
                    // loaded "False" clears a flag that was set earlier.
                    HasCloseBatchForAllTerminals =
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_CLOSEBATCHFORALLTERMINALS].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETCONFIGURATION] != null)
                {
                    SetGetConfiguration(Convert.ToBoolean(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETCONFIGURATION].Value));
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTRENVOLIATRANSACTION] != null)
                {
                    _hasGetLastRenvoliaTransaction =
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTRENVOLIATRANSACTION].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTTERMINALTRANSACTION] != null)
                {
                    _hasGetLastTerminalTransaction =
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETLASTTERMINALTRANSACTION].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETTERMINALIDS] != null)
                {
                    SetGetTerminalIds(Convert.ToBoolean(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_GETTERMINALIDS].Value));
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_VOIDLASTTERMINALTRANSACTION] != null)
                {
                    HasVoidLastTerminalTransaction =
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_VOIDLASTTERMINALTRANSACTION].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LASTRECEIPTFORREGISTERID] != null)
                {
                    SetLastReceiptForRegisterId(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LASTRECEIPTFORREGISTERID].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LOCATIONID] != null)
                {
                    // LocationId, RegisterId and TerminalId are plain values with no flag, and a
                    // missing attribute keeps the current value.
                    LocationId = xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_LOCATIONID].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID] !=
                    null)
                {
                    // Order matters: this runs before the UseManualCardEntryMode attribute below,
                    // which overrides the mode set here. With
                    // ManualCardEntryModeForRegisterId="R1" and UseManualCardEntryMode="True",
                    // this call first sets the mode to false, and SetUseManualCardEntryMode then
                    // sets it back to true.
                    SetManualEntryModeForRegisterId(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID].
                            Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_OFFLINEAUTHORIZATIONNUMBER] != null)
                {
                    // Read whether or not UseOfflineMode is present, unlike in the base loader,
                    // and marks the number as an update.
                    SetOfflineAuthorizationNumber(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_OFFLINEAUTHORIZATIONNUMBER].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REFUNDAUTHORIZATIONCODE] != null)
                {
                    SetRefundAuthorizationCode(
                        xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REFUNDAUTHORIZATIONCODE].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REGISTERID] != null)
                {
                    RegisterId = xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_REGISTERID].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TERMINALID] != null)
                {
                    TerminalId = xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TERMINALID].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TIPAMOUNT] != null)
                {
                    // Convert.ToDecimal parses with the current culture. A value it cannot parse
                    // throws and ends loading here, leaving the offline and manual-mode attributes
                    // after it unread.
                    SetTipAmount(
                        Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_TIPAMOUNT].Value));
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEOFFLINEMODE] != null)
                {
                    // The base loader already applied the offline and manual-mode values.
                    // Repeating them through the Set methods is what raises their update flags, so
                    // GetXml writes them again.
                    SetUseOfflineMode(
                        Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEOFFLINEMODE].Value));
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODE] != null)
                {
                    SetUseManualCardEntryMode(
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_USEMANUALCARDENTRYMODE].Value));
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_VOIDLASTTERMINALTRANSACTION] != null)
                {
                    HasVoidLastTerminalTransaction =
                        Convert.ToBoolean(
                            xmlDoc[__XMLROOTNODENAME].Attributes[__PARAMETER_VOIDLASTTERMINALTRANSACTION].Value);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
