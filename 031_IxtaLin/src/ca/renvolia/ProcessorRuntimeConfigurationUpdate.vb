' Holds a set of runtime update instructions for a payment processor and converts them to and from
' one XML element. Each instruction is a value field paired with a Has flag. The Set and Trigger
' methods fill the value and raise the flag, and GetXml writes an attribute only for raised flags,
' plus LocationId, RegisterId and TerminalId whenever they are not blank. LoadXml works the other
' way: it passes the whole string to the inherited configuration, then reads each known attribute
' back through the same setters. GetXml starts by copying the base configuration's root attributes
' and child nodes, so base settings and these instructions travel in one element.
Imports System.Xml

Namespace ca.renvolia
''' <summary>
''' UseOfflineMode, UseManualCardEntryMode, OfflineAuthorizationNumber,
''' ManualCardEntryModeForRegisterId and the base Xml text are inherited from
''' ProcessorRuntimeConfiguration and used here without being declared again.
''' </summary>
Public Class ProcessorRuntimeConfigurationUpdate
    Inherits ProcessorRuntimeConfiguration
    ' input xml property names
    Public Const __XMLROOTNODENAME As String = "ProcessorRuntimeConfigurationUpdate"
    ''' <summary>
    ''' These attribute names are shared by GetXml and LoadXml. Changing a value changes both what
    ''' is written and what is recognised on read. The value of
    ''' __PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID is ManualCardEntryModeForRegisterId, without
    ''' the Use prefix that the constant name carries.
    ''' </summary>
    Public Const __PARAMETER_AUTHCODE As String = "AuthCode"
    Public Const __PARAMETER_CLOSEBATCHFORALLTERMINALS As String = "CloseBatchForAllTerminals"
    Public Const __PARAMETER_CLOSEBATCHFORREGISTERID As String = "CloseBatchForRegisterId"
    Public Const __PARAMETER_CLOSEBATCHFORTERMINALID As String = "CloseBatchForTerminalId"
    Public Const __PARAMETER_CUSTOMTRANSACTIONCOMMAND As String = "CustomTransactionCommand"
    Public Const __PARAMETER_GETCONFIGURATION As String = "GetConfiguration"
    Public Const __PARAMETER_GETTERMINALIDS As String = "GetTerminalIds"
    Public Const __PARAMETER_LASTRECEIPTFORREGISTERID As String = "LastReceiptForRegisterId"
    Public Const __PARAMETER_GETLASTRENVOLIATRANSACTION As String = "GetLastRenvoliaTransaction"
    Public Const __PARAMETER_GETLASTTERMINALTRANSACTION As String = "GetLastTerminalTransaction"
    Public Const __PARAMETER_LOCATIONID As String = "LocationId"
    Public Const __PARAMETER_OFFLINEAUTHORIZATIONNUMBER As String = "OfflineAuthorizationNumber"
    Public Const __PARAMETER_REGISTERID As String = "RegisterId"
    Public Const __PARAMETER_TERMINALID As String = "TerminalId"
    Public Const __PARAMETER_TIPAMOUNT As String = "TipAmount"
    Public Const __PARAMETER_REFUNDAUTHORIZATIONCODE As String = "RefundAuthorizationCode"
    Public Const __PARAMETER_USEOFFLINEMODE As String = "UseOfflineMode"
    Public Const __PARAMETER_USEMANUALCARDENTRYMODE As String = "UseManualCardEntryMode"
    Public Const __PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID As String = "ManualCardEntryModeForRegisterId"
    Public Const __PARAMETER_VOIDLASTTERMINALTRANSACTION As String = "VoidLastTerminalTransaction"

    ''' <summary>
    ''' Each instruction keeps its value in these fields and, in the _has fields, whether it was
    ''' requested. GetXml reads the flags, not the values, to decide what to emit, so a value set
    ''' through its property without its flag is not written.
    ''' </summary>
    Private _authCode As String
    Private _customTransactionCommand As String
    Private _closeBatchForRegisterId As String
    Private _closeBatchForTerminalId As String
    Private _getConfiguration As Boolean
    Private _getTerminalIds As Boolean
    Private _hasAuthCode As Boolean
    Private _hasCloseBatchAllTerminals As Boolean
    Private _hasCloseBatchForRegisterId As Boolean
    Private _hasCloseBatchForTerminalId As Boolean
    Private _hasCustomTransactionCommand As Boolean
    Private _hasGetConfiguration As Boolean
    Private _hasGetLastRenvoliaTransaction As Boolean
    ''' <summary>
    ''' Raised by both SetGetLastReceiptForRegisterId and SetLastReceiptForRegisterId; it controls
    ''' the LastReceiptForRegisterId attribute.
    ''' </summary>
    Private _hasGetLastReceipt As Boolean
    Private _hasGetLastTerminalTransaction As Boolean
    Private _hasGetTerminalIds As Boolean
    Private _hasLastReceiptForRegisterId As Boolean
    Private _hasManualCardEntryModeForRegisterId As Boolean
    Private _hasOfflineAuthorizationNumberUpdate As Boolean
    Private _hasRefundAuthorizationCode As Boolean
    Private _hasTipAmount As Boolean
    Private _hasUseOfflineUpdate As Boolean
    Private _hasUseManualCardEntryModeUpdate As Boolean
    Private _hasVoidLastTerminalTransaction As Boolean
    Private _lastReceiptForRegisterId As String
    Private _locationId As String
    Private _refundAuthorizationCode As String
    Private _registerId As String
    Private _terminalId As String
    ''' <summary>
    ''' Stored as Decimal even though TipAmount exposes it as Object; the setter converts on the way
    ''' in.
    ''' </summary>
    Private _tipAmount As Decimal

    ''' <summary>
    ''' Update handler for DPAS to take a pre-entered authorization code
    ''' </summary>
    Public Property AuthCode() As String
        Get
            Return _authCode
        End Get
        Set(ByVal value As String)
            ' Trim strips surrounding spaces, so " 1234 " is stored as "1234". The setter calls a
            ' method on value, so it needs a non-null string.
            _authCode = value.Trim
        End Set
    End Property
    ''' <summary>
    ''' The setter raises no flag. Use SetCloseBatchForRegisterId so that HasCloseBatchForRegisterId
    ''' is raised and the value reaches the XML.
    ''' </summary>
    Public Property CloseBatchForRegisterId() As String
        Get
            Return _closeBatchForRegisterId
        End Get
        Set(ByVal value As String)
            _closeBatchForRegisterId = value
        End Set
    End Property
    Public Property CloseBatchForTerminalId() As String
        Get
            Return _closeBatchForTerminalId
        End Get
        Set(ByVal value As String)
            _closeBatchForTerminalId = value
        End Set
    End Property
    Public Property CustomTransactionCommand() As String
        Get
            Return _customTransactionCommand
        End Get
        Set(ByVal value As String)
            _customTransactionCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the requested value. Only HasGetConfiguration decides whether it is written, so False
    ''' can be sent explicitly.
    ''' </summary>
    Public Property GetConfiguration() As Boolean
        Get
            Return _getConfiguration
        End Get
        Set(ByVal value As Boolean)
            _getConfiguration = value
        End Set
    End Property
    Public Property GetTerminalIds() As Boolean
        Get
            Return _getTerminalIds
        End Get
        Set(ByVal value As Boolean)
            _getTerminalIds = value
        End Set
    End Property
    ''' <summary>
    ''' The Has properties can also be set directly, which lets a caller suppress or force an
    ''' attribute without touching its value.
    ''' </summary>
    Public Property HasAuthCode() As Boolean
        Get
            Return _hasAuthCode
        End Get
        Set(ByVal value As Boolean)
            _hasAuthCode = value
        End Set
    End Property
    ''' <summary>
    ''' This instruction has no value field of its own; the flag is the value, and it is written as
    ''' True.
    ''' </summary>
    Public Property HasCloseBatchForAllTerminals() As Boolean
        Get
            Return _hasCloseBatchAllTerminals
        End Get
        Set(ByVal value As Boolean)
            _hasCloseBatchAllTerminals = value
        End Set
    End Property
    Public Property HasCloseBatchForRegisterId() As Boolean
        Get
            Return _hasCloseBatchForRegisterId
        End Get
        Set(ByVal value As Boolean)
            _hasCloseBatchForRegisterId = value
        End Set
    End Property
    Public Property HasCloseBatchForTerminalId() As Boolean
        Get
            Return _hasCloseBatchForTerminalId
        End Get
        Set(ByVal value As Boolean)
            _hasCloseBatchForTerminalId = value
        End Set
    End Property
    Public Property HasCustomTransactionCommand() As Boolean
        Get
            Return _hasCustomTransactionCommand
        End Get
        Set(ByVal value As Boolean)
            _hasCustomTransactionCommand = value
        End Set
    End Property
    Public Property HasGetConfiguration() As Boolean
        Get
            Return _hasGetConfiguration
        End Get
        Set(ByVal value As Boolean)
            _hasGetConfiguration = value
        End Set
    End Property
    Public Property HasGetLastRenvoliaTransaction() As Boolean
        Get
            Return _hasGetLastRenvoliaTransaction
        End Get
        Set(ByVal value As Boolean)
            _hasGetLastRenvoliaTransaction = value
        End Set
    End Property
    Public Property HasGetLastReceipt() As Boolean
        Get
            Return _hasGetLastReceipt
        End Get
        Set(ByVal value As Boolean)
            _hasGetLastReceipt = value
        End Set
    End Property
    Public Property HasGetTerminalIds() As Boolean
        Get
            Return _hasGetTerminalIds
        End Get
        Set(ByVal value As Boolean)
            _hasGetTerminalIds = value
        End Set
    End Property
    Public Property HasGetLastTerminalTransaction() As Boolean
        Get
            Return _hasGetLastTerminalTransaction
        End Get
        Set(ByVal value As Boolean)
            _hasGetLastTerminalTransaction = value
        End Set
    End Property
    ''' <summary>
    ''' Controls output of the inherited ManualCardEntryModeForRegisterId value under the
    ''' ManualCardEntryModeForRegisterId attribute.
    ''' </summary>
    Public Property HasManualEntryModeForRegisterIdUpdate() As Boolean
        Get
            Return _hasManualCardEntryModeForRegisterId
        End Get
        Set(ByVal value As Boolean)
            _hasManualCardEntryModeForRegisterId = value
        End Set
    End Property
    ''' <summary>
    ''' Controls output of the inherited OfflineAuthorizationNumber.
    ''' </summary>
    Public Property HasOfflineAuthorizationNumberUpdate() As Boolean
        Get
            Return _hasOfflineAuthorizationNumberUpdate
        End Get
        Set(ByVal value As Boolean)
            _hasOfflineAuthorizationNumberUpdate = value
        End Set
    End Property
    Public Property HasRefundAuthCode() As Boolean
        Get
            Return _hasRefundAuthorizationCode
        End Get
        Set(ByVal value As Boolean)
            _hasRefundAuthorizationCode = value
        End Set
    End Property
    Public Property HasTipAmount() As Boolean
        Get
            Return _hasTipAmount
        End Get
        Set(ByVal value As Boolean)
            _hasTipAmount = value
        End Set
    End Property
    ''' <summary>
    ''' Controls output of the inherited UseOfflineMode.
    ''' </summary>
    Public Property HasUseOfflineUpdate() As Boolean
        Get
            Return _hasUseOfflineUpdate
        End Get
        Set(ByVal value As Boolean)
            _hasUseOfflineUpdate = value
        End Set
    End Property
    ''' <summary>
    ''' Controls output of the inherited UseManualCardEntryMode. Both SetUseManualCardEntryMode and
    ''' SetManualEntryModeForRegisterId raise it.
    ''' </summary>
    Public Property HasUseManualCardEntryModeUpdate() As Boolean
        Get
            Return _hasUseManualCardEntryModeUpdate
        End Get
        Set(ByVal value As Boolean)
            _hasUseManualCardEntryModeUpdate = value
        End Set
    End Property
    Public Property HasVoidLastTerminalTransaction() As Boolean
        Get
            Return _hasVoidLastTerminalTransaction
        End Get
        Set(ByVal value As Boolean)
            _hasVoidLastTerminalTransaction = value
        End Set
    End Property
    Public Property LastReceiptForRegisterId() As String
        Get
            Return _lastReceiptForRegisterId
        End Get
        Set(ByVal value As String)
            _lastReceiptForRegisterId = value
        End Set
    End Property
    ''' <summary>
    ''' Location Id value to be used if different than the one defined in GlobalProperties
    ''' Defines location where the payment was processed to allow Refunds of terminal payments at a different location
    ''' </summary>
    Public Property LocationId() As String
        Get
            Return _locationId
        End Get
        Set(ByVal value As String)
            ' Trimmed like RegisterId and TerminalId. GetXml writes these three whenever they are
            ' non-blank, without any Has flag, so a value of only spaces becomes empty and is left
            ' out.
            _locationId = value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Register Id value to be used if different than the one definded in GlobalProperties
    ''' Defines register where the payment was processed to allow Refunds of terminal payments at a different register
    ''' </summary>
    Public Property RegisterId() As String
        Get
            Return _registerId
        End Get
        Set(ByVal value As String)
            _registerId = value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Term Id value to be used if different than the one definded in GlobalProperties
    ''' Defines terminal where the payment was processed to allow Refunds of terminal payments at a different terminal
    ''' </summary>
    Public Property TerminalId() As String
        Get
            Return _terminalId
        End Get
        Set(ByVal value As String)
            _terminalId = value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Typed Object but always holds a Decimal. The setter casts with CType, so Nothing becomes 0
    ''' and a value that cannot be converted throws before the field changes.
    ''' </summary>
    Public Property TipAmount() As Object
        Get
            Return _tipAmount
        End Get
        Set(ByVal value As Object)
            _tipAmount = CType(value, Decimal)
        End Set
    End Property
    Public Property RefundAuthorizationCode() As String
        Get
            Return _refundAuthorizationCode
        End Get
        Set(ByVal value As String)
            ' Trimmed on the way in; the matching flag is raised separately by
            ' SetRefundAuthorizationCode.
            _refundAuthorizationCode = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Xml data used to communicate transaction instructions
    ''' </summary>
    Public Property Xml() As String
        Get
            ' Built fresh on every read, so it reflects the flags and the base configuration as
            ' they are at that moment.
            Return GetXml()
        End Get
        Set(ByVal value As String)
            ' Assigning runs LoadXml, which only touches members whose attributes are present.
            ' Anything set earlier on this object stays, so assigning to a populated object merges
            ' rather than replaces.
            LoadXml(value)
        End Set
    End Property

    ''' <summary>
    ''' Instantiate an empty ProcessorRuntimeConfigurationUpdate object.
    ''' </summary>
    Public Sub New()
        ' Strings start empty rather than Nothing, so the trimming setters and the blank checks in
        ' GetXml have a value to work on. Every flag starts lowered, so a new object produces only
        ' the root element plus whatever the base configuration adds.
        _authCode = String.Empty
        _customTransactionCommand = String.Empty
        _closeBatchForRegisterId = String.Empty
        _closeBatchForTerminalId = String.Empty
        _getConfiguration = False
        _getTerminalIds = False
        _hasAuthCode = False
        _hasCloseBatchAllTerminals = False
        _hasCloseBatchForRegisterId = False
        _hasCloseBatchForTerminalId = False
        _hasCustomTransactionCommand = False
        _hasGetConfiguration = False
        _hasGetLastRenvoliaTransaction = False
        _hasGetLastReceipt = False
        _hasGetLastTerminalTransaction = False
        _hasGetTerminalIds = False
        _hasLastReceiptForRegisterId = False
        _hasManualCardEntryModeForRegisterId = False
        _hasOfflineAuthorizationNumberUpdate = False
        _hasRefundAuthorizationCode = False
        _hasTipAmount = False
        _hasUseOfflineUpdate = False
        _hasUseManualCardEntryModeUpdate = False
        _hasVoidLastTerminalTransaction = False
        _lastReceiptForRegisterId = String.Empty
        _locationId = String.Empty
        _refundAuthorizationCode = String.Empty
        _registerId = String.Empty
        _terminalId = String.Empty
        ' Assigning Nothing to a Decimal gives 0.
        _tipAmount = Nothing
    End Sub
    Public Sub New(ByVal xmlData As String)
        ' Defaults are set first, so attributes missing from xmlData, or a document LoadXml
        ' rejects, leave the object in its empty state.
        Me.New()
        Xml = xmlData
    End Sub
    Public Sub SetAuthCode(ByVal authCodeValue As String)
        AuthCode = authCodeValue
        ' The flag follows the trimmed value. "  " trims to empty and leaves HasAuthCode False, so
        ' no AuthCode attribute is written, while " A1 " becomes "A1" with the flag True.
        HasAuthCode = Not _authCode.IsNullOrWhiteSpace
    End Sub
    Public Sub SetCloseBatchForRegisterId(ByVal registerIdValue As String)
        CloseBatchForRegisterId = registerIdValue
        ' Unlike SetAuthCode, this raises the flag even for an empty id, which is then written as
        ' an empty attribute.
        HasCloseBatchForRegisterId = True
    End Sub
    Public Sub SetCloseBatchForTerminalId(ByVal terminalIdValue As String)
        CloseBatchForTerminalId = terminalIdValue
        HasCloseBatchForTerminalId = True
    End Sub
    Public Sub SetCustomTransactionCommand(ByVal command As String)
        ' Writes the field directly, so the command is stored as given, without trimming.
        _customTransactionCommand = command
        HasCustomTransactionCommand = True
    End Sub
    Public Sub SetOfflineAuthorizationNumber(ByVal authorizationNumber As String)
        OfflineAuthorizationNumber = authorizationNumber
        HasOfflineAuthorizationNumberUpdate = True
    End Sub
    ''' <summary>
    ''' Always raises HasGetConfiguration, so SetGetConfiguration(False) still writes
    ''' GetConfiguration="False". SetGetTerminalIds behaves differently.
    ''' </summary>
    Public Sub SetGetConfiguration(ByVal getConfigurationValue As Boolean)
        GetConfiguration = getConfigurationValue
        HasGetConfiguration = True
    End Sub
    Public Sub SetGetLastReceiptForRegisterId()
        ' Uses GlobalProperties.Register as the register id.
        SetGetLastReceiptForRegisterId(GlobalProperties.Register)
    End Sub
    Public Sub SetGetLastReceiptForRegisterId(ByVal registerIdValue As String)
        HasGetLastReceipt = True
        LastReceiptForRegisterId = registerIdValue
    End Sub
    Public Sub SetGetLastRenvoliaTransaction()
        HasGetLastRenvoliaTransaction = True
    End Sub
    ''' <summary>
    ''' Blank arguments fall back to GlobalProperties. For example, ("", "R2") takes LocationId from
    ''' GlobalProperties.Location and sets RegisterId to "R2". IIf evaluates both branches, so the
    ''' GlobalProperties values are read even when the argument is used.
    ''' </summary>
    Public Sub SetGetLastRenvoliaTransactionForLocationRegister(ByVal locationIdValue As String, ByVal registerIdValue As String)
        HasGetLastRenvoliaTransaction = True
        LocationId = CStr(IIf(Not locationIdValue.IsNullOrWhiteSpace, locationIdValue, GlobalProperties.Location))
        RegisterId = CStr(IIf(Not registerIdValue.IsNullOrWhiteSpace, registerIdValue, GlobalProperties.Register))
    End Sub
    Public Sub SetGetLastTerminalTransaction()
        HasGetLastTerminalTransaction = True
    End Sub
    Public Sub SetGetLastTerminalTransactionForLocationRegister(ByVal locationIdValue As String, ByVal registerIdValue As String)
        HasGetLastTerminalTransaction = True
        LocationId = GlobalProperties.Location
        ' A blank register id falls back to GlobalProperties.Register. The value is then trimmed
        ' by the RegisterId setter.
        RegisterId = CStr(IIf(Not registerIdValue.IsNullOrWhiteSpace, registerIdValue, GlobalProperties.Register))
    End Sub
    ''' <summary>
    ''' Passing False lowers HasGetTerminalIds, so the attribute is left out rather than written as
    ''' False.
    ''' </summary>
    Public Sub SetGetTerminalIds(ByVal getTerminalIdsValue As Boolean)
        ' Both the GetTerminalIds value and the Has flag follow the argument.
        Me.GetTerminalIds = getTerminalIdsValue
        Me.HasGetTerminalIds = getTerminalIdsValue
    End Sub
    Public Sub SetLastReceiptForRegisterId(ByVal registerIdValue As String)
        ' Same effect as SetGetLastReceiptForRegisterId(String); LoadXml uses this one.
        LastReceiptForRegisterId = registerIdValue
        HasGetLastReceipt = True
    End Sub
    Public Sub SetManualEntryModeForRegisterId(ByVal registerIdValue As String)
        ManualCardEntryModeForRegisterId = registerIdValue
        HasManualEntryModeForRegisterIdUpdate = True
        ' An empty or Nothing register id sets UseManualCardEntryMode True, and any other id sets
        ' it False. HasUseManualCardEntryModeUpdate is raised either way, so GetXml writes both
        ' the id and the mode.
        If String.IsNullOrEmpty(registerIdValue) Then
            UseManualCardEntryMode = True
            HasUseManualCardEntryModeUpdate = True
        Else
            UseManualCardEntryMode = False
            HasUseManualCardEntryModeUpdate = True
        End If
    End Sub
    Public Sub SetRefundAuthorizationCode(ByVal authorizationCode As String)
        ' The flag is raised even when the code is blank, unlike SetAuthCode.
        _hasRefundAuthorizationCode = True
        RefundAuthorizationCode = authorizationCode
    End Sub
    Public Sub SetTipAmount(ByVal tipAmountValue As Decimal)
        _hasTipAmount = True
        ' Goes through the Object-typed TipAmount property, which converts the value back to
        ' Decimal for the field.
        Me.TipAmount = tipAmountValue
    End Sub
    Public Sub SetUseManualCardEntryMode(ByVal useManualCardEntryModeValue As Boolean)
        UseManualCardEntryMode = useManualCardEntryModeValue
        HasUseManualCardEntryModeUpdate = True
    End Sub
    Public Sub SetUseOfflineMode(ByVal useOffline As Boolean)
        UseOfflineMode = useOffline
        HasUseOfflineUpdate = True
    End Sub
    Public Sub SetVoidLastTerminalTransaction(ByVal locationIdValue As String, ByVal registerIdValue As String, ByVal authCodeValue As String)
        ' Combines three settings. The auth code goes through SetAuthCode, so a blank code leaves
        ' HasAuthCode False. LocationId and RegisterId are trimmed and written only if non-blank.
        HasVoidLastTerminalTransaction = True
        SetAuthCode(authCodeValue)
        LocationId = locationIdValue
        RegisterId = registerIdValue
    End Sub
    Public Sub TriggerBatchCloseForAllTerminals()
        HasCloseBatchForAllTerminals = True
    End Sub
    ''' <summary>
    ''' Same effect as SetCloseBatchForTerminalId.
    ''' </summary>
    Public Sub TriggerCloseBatchForTerminal(ByVal terminalIdValue As String)
        CloseBatchForTerminalId = terminalIdValue
        HasCloseBatchForTerminalId = True
    End Sub
    Friend Function GetXml() As String
        ' this xml data will be passed to DPAS using the clause "INSTRUCTIONS" passed to SYX_ClosureUpdate
        ' Syx code would be DPAS\Trunk\BDLS\CODE\CONSUMER\Processors\Syx_ClosureUpdate.e

        Dim xmlDoc As New XmlDocument
        ' Parses the inherited configuration's XML so that its root attributes and children can be
        ' copied into the new root.
        Dim baseXmlDoc As New XmlDocument
        Dim customBaseXml As XmlAttribute

        xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME))
        ' Assigning InnerXml parses the string. Text that is not well-formed XML throws here, and
        ' this method does not catch it.
        baseXmlDoc.InnerXml = MyBase.Xml

        ' set additional parameters from base class
        If baseXmlDoc.ChildNodes.Count = 1 Then
            ' Base attributes go in first. XmlAttributeCollection.Append removes an existing
            ' attribute with the same name before adding the new one, so an update attribute
            ' written later replaces a base attribute of the same name.
            For Each customBaseXml In baseXmlDoc.ChildNodes(0).Attributes
                xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(customBaseXml.Name))
                xmlDoc(__XMLROOTNODENAME).Attributes(customBaseXml.Name).Value = customBaseXml.Value
            Next
            ' look for custom xml in base class
            If baseXmlDoc.ChildNodes(0).ChildNodes.Count > 0 Then
                For Each customXmlNode As XmlNode In baseXmlDoc.ChildNodes(0).ChildNodes
                    ' Child nodes are appended as markup text, so each append reparses the
                    ' accumulated InnerXml of the root.
                    xmlDoc(__XMLROOTNODENAME).InnerXml &= customXmlNode.OuterXml
                Next
            End If
        End If

        ' Each block below appends an attribute only when its condition holds. The order of the
        ' blocks is the order of the attributes in the output.
        If HasAuthCode Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_AUTHCODE))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_AUTHCODE).Value = AuthCode
        End If

        If HasCustomTransactionCommand Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_CUSTOMTRANSACTIONCOMMAND))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CUSTOMTRANSACTIONCOMMAND).Value = CustomTransactionCommand
        End If

        If HasCloseBatchForRegisterId Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_CLOSEBATCHFORREGISTERID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORREGISTERID).Value = CloseBatchForRegisterId.ToString
        End If

        If HasCloseBatchForTerminalId Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_CLOSEBATCHFORTERMINALID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORTERMINALID).Value = CloseBatchForTerminalId.ToString
        End If

        If HasCloseBatchForAllTerminals Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_CLOSEBATCHFORALLTERMINALS))
            ' Writes the flag itself, so the value here is always True. The same holds for
            ' GetLastRenvoliaTransaction, GetLastTerminalTransaction and
            ' VoidLastTerminalTransaction.
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORALLTERMINALS).Value = HasCloseBatchForAllTerminals.ToString
        End If

        If HasGetConfiguration Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETCONFIGURATION))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETCONFIGURATION).Value = GetConfiguration.ToString
        End If

        If HasGetLastRenvoliaTransaction Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETLASTRENVOLIATRANSACTION))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTRENVOLIATRANSACTION).Value = HasGetLastRenvoliaTransaction.ToString
        End If

        If HasGetLastTerminalTransaction Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETLASTTERMINALTRANSACTION))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTTERMINALTRANSACTION).Value = HasGetLastTerminalTransaction.ToString
        End If

        If HasGetTerminalIds Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_GETTERMINALIDS))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETTERMINALIDS).Value = GetTerminalIds.ToString
        End If

        If HasGetLastReceipt Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_LASTRECEIPTFORREGISTERID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LASTRECEIPTFORREGISTERID).Value = LastReceiptForRegisterId.ToString
        End If

        If HasUseOfflineUpdate Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_USEOFFLINEMODE))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEOFFLINEMODE).Value = UseOfflineMode.ToString
        End If

        ' No flag controls this. A non-blank LocationId is always written, including one set by
        ' SetVoidLastTerminalTransaction or the GetLast methods.
        If Not LocationId.IsNullOrWhiteSpace Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_LOCATIONID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LOCATIONID).Value = LocationId
        End If

        If HasUseManualCardEntryModeUpdate Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_USEMANUALCARDENTRYMODE))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODE).Value = UseManualCardEntryMode.ToString
        End If

        If HasManualEntryModeForRegisterIdUpdate Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID).Value = ManualCardEntryModeForRegisterId
        End If

        If HasOfflineAuthorizationNumberUpdate Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_OFFLINEAUTHORIZATIONNUMBER))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_OFFLINEAUTHORIZATIONNUMBER).Value = OfflineAuthorizationNumber
        End If

        If HasRefundAuthCode Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_REFUNDAUTHORIZATIONCODE))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REFUNDAUTHORIZATIONCODE).Value = RefundAuthorizationCode
        End If

        If Not RegisterId.IsNullOrWhiteSpace Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_REGISTERID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REGISTERID).Value = RegisterId
        End If

        If Not TerminalId.IsNullOrWhiteSpace Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_TERMINALID))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TERMINALID).Value = TerminalId
        End If

        If HasTipAmount Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_TIPAMOUNT))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TIPAMOUNT).Value = CStr(TipAmount)
        End If

        If HasVoidLastTerminalTransaction Then
            xmlDoc(__XMLROOTNODENAME).Attributes.Append(xmlDoc.CreateAttribute(__PARAMETER_VOIDLASTTERMINALTRANSACTION))
            xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_VOIDLASTTERMINALTRANSACTION).Value = HasVoidLastTerminalTransaction.ToString
        End If

        ' return xml as string without adding header
        Return xmlDoc.InnerXml()
    End Function
    ''' <summary>
    ''' Parses xmlData and replays each recognised attribute through the matching Set method or
    ''' property, so the flags end up as if the caller had made those calls. Parse errors, bad
    ''' booleans and bad numbers are caught and discarded. Attributes handled before the failure
    ''' stay applied, later ones are skipped, and the caller gets no signal.
    ''' </summary>
    Friend Sub LoadXml(ByVal xmlData As String)
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.InnerXml = xmlData
            ' A document whose root is not this element is ignored entirely, and the base
            ' configuration is not updated either.
            If xmlDoc(__XMLROOTNODENAME) Is Nothing Then
                Exit Sub
            End If
            ' The whole string, update attributes included, goes to the inherited configuration
            ' before any attribute is read here.
            MyBase.Xml = xmlData
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_AUTHCODE) Is Nothing) Then
                SetAuthCode(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_AUTHCODE).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CUSTOMTRANSACTIONCOMMAND) Is Nothing) Then
                SetCustomTransactionCommand(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CUSTOMTRANSACTIONCOMMAND).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORREGISTERID) Is Nothing) Then
                SetCloseBatchForRegisterId(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORREGISTERID).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORTERMINALID) Is Nothing) Then
                SetCloseBatchForTerminalId(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORTERMINALID).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORALLTERMINALS) Is Nothing) Then
                ' Assigned straight to the flag, so "True" raises it and "False" lowers it.
                ' Convert.ToBoolean accepts either word regardless of case and throws on anything
                ' else, which ends the load.
                HasCloseBatchForAllTerminals = Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_CLOSEBATCHFORALLTERMINALS).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETCONFIGURATION) Is Nothing) Then
                SetGetConfiguration(Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETCONFIGURATION).Value))
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTRENVOLIATRANSACTION) Is Nothing) Then
                ' Written to the backing field directly. "False" lowers the flag, so the attribute
                ' is then omitted on output.
                _hasGetLastRenvoliaTransaction = Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTRENVOLIATRANSACTION).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTTERMINALTRANSACTION) Is Nothing) Then
                _hasGetLastTerminalTransaction = Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETLASTTERMINALTRANSACTION).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETTERMINALIDS) Is Nothing) Then
                SetGetTerminalIds(Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_GETTERMINALIDS).Value))
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LASTRECEIPTFORREGISTERID) Is Nothing) Then
                SetLastReceiptForRegisterId(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LASTRECEIPTFORREGISTERID).Value)
            End If
            ' LocationId, RegisterId and TerminalId have no flag. They are written back on output
            ' whenever they are non-blank after trimming.
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LOCATIONID) Is Nothing) Then
                Me.LocationId = xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_LOCATIONID).Value
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID) Is Nothing) Then
                ' Handled before UseManualCardEntryMode, so an explicit UseManualCardEntryMode
                ' attribute overrides the mode this call derives from the register id. For
                ' example, ManualCardEntryModeForRegisterId="" with UseManualCardEntryMode="False"
                ' ends with the mode False.
                SetManualEntryModeForRegisterId(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODEFORREGISTERID).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_OFFLINEAUTHORIZATIONNUMBER) Is Nothing) Then
                SetOfflineAuthorizationNumber(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_OFFLINEAUTHORIZATIONNUMBER).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REFUNDAUTHORIZATIONCODE) Is Nothing) Then
                SetRefundAuthorizationCode(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REFUNDAUTHORIZATIONCODE).Value)
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REGISTERID) Is Nothing) Then
                Me.RegisterId = xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_REGISTERID).Value
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TERMINALID) Is Nothing) Then
                Me.TerminalId = xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TERMINALID).Value
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TIPAMOUNT) Is Nothing) Then
                ' Parsed as Double with the current culture, then converted to Decimal; for
                ' example, "12.50" becomes 12.5. Text that is not a number throws and ends the
                ' load.
                SetTipAmount(CDec(Convert.ToDouble(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_TIPAMOUNT).Value)))
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEOFFLINEMODE) Is Nothing) Then
                SetUseOfflineMode(Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEOFFLINEMODE).Value))
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODE) Is Nothing) Then
                SetUseManualCardEntryMode(Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_USEMANUALCARDENTRYMODE).Value))
            End If
            If Not (xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_VOIDLASTTERMINALTRANSACTION) Is Nothing) Then
                ' Assigned straight to the flag, in the same way as the all-terminals and
                ' last-transaction flags.
                HasVoidLastTerminalTransaction = Convert.ToBoolean(xmlDoc(__XMLROOTNODENAME).Attributes(__PARAMETER_VOIDLASTTERMINALTRANSACTION).Value)
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
