' Declares a client-side WCF service contract whose operations are named for installation
' authorization, client locations, terminal license counts, software update packages and license
' and configuration validation. Each operation appears twice, as a blocking method and as a
' Task-returning Async method carrying the same Action and ReplyAction, so the service-model
' runtime treats each pair as one wire operation and a caller may use either form. The interface
' only describes messages; a channel or client built from it does the sending, and the
' ConfigurationName links it to an endpoint in the application's configuration.
Option Strict On
Option Explicit On



''' <summary>
''' ConfigurationName must equal the contract named by the client endpoint in configuration, or
''' creating a channel or client for this interface cannot find the endpoint. No Namespace is given,
''' so the default tempuri.org namespace applies, which is why every Action below begins with it;
''' changing the namespace or any Action on only one side breaks dispatch on the server.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IPayLinq")>  _
Public Interface IPayLinq
    
    ''' <summary>
    ''' The server dispatches on the Action string, and ReplyAction must match the action the server
    ''' puts on its reply. Here both strings are identical, while some later operations end their
    ''' ReplyAction in Response, so each value must be copied exactly as the service declares it
    ''' rather than following a pattern. Parameter names become element names in the message, so
    ''' renaming clientId, installationId or authorizationCode changes what is sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/AuthorizeInstallation", ReplyAction:="http://tempuri.org/IPayLinq/AuthorizeInstallation")>  _
    Function AuthorizeInstallation(ByVal clientId As String, ByVal installationId As Integer, ByVal authorizationCode As String) As Boolean
    
    ''' <summary>
    ''' Task-based twin of the method above, with identical Action and ReplyAction; the runtime maps
    ''' both to one operation, so only one message goes out whichever is called, and the attributes
    ''' of the pair must stay identical for that pairing to hold.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/AuthorizeInstallation", ReplyAction:="http://tempuri.org/IPayLinq/AuthorizeInstallation")>  _
    Function AuthorizeInstallationAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal authorizationCode As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' Returns a generic List of location records that the data contract serializer rebuilds on the
    ''' client, so the record type must serialize under the same data contract the server uses.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocations", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocations")>  _
    Function GetClientLocations(ByVal clientId As String, ByVal clientName As String) As System.Collections.Generic.List(Of ca.renvolia.SynoRex.RenvoliaClientLocation)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocations", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocations")>  _
    Function GetClientLocationsAsync(ByVal clientId As String, ByVal clientName As String) As System.Threading.Tasks.Task(Of System.Collections.Generic.List(Of ca.renvolia.SynoRex.RenvoliaClientLocation))
    
    ''' <summary>
    ''' Takes the same two inputs as GetClientLocations but answers with one String; nothing in the
    ''' contract fixes its format, so callers depend on the layout the server produces.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocationIds", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocationIds")>  _
    Function GetClientLocationIds(ByVal clientId As String, ByVal clientName As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocationIds", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocationIds")>  _
    Function GetClientLocationIdsAsync(ByVal clientId As String, ByVal clientName As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' The three license-total operations each take only clientId and return an Integer. They are
    ''' separate round trips, so values read from them one after another are not taken at a single
    ''' instant.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesTotal")>  _
    Function GetClientTerminalLicensesTotal(ByVal clientId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesTotal")>  _
    Function GetClientTerminalLicensesTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' This ReplyAction ends in Response while the neighbouring total operations reuse the Action
    ''' string; each must match what the service actually emits.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesAvailableTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesAvailableTotalResponse")>  _
    Function GetClientTerminalLicensesAvailableTotal(ByVal clientId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesAvailableTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesAvailableTotalResponse")>  _
    Function GetClientTerminalLicensesAvailableTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesUsedTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesUsedTotal")>  _
    Function GetClientTerminalLicensesUsedTotal(ByVal clientId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesUsedTotal", ReplyAction:="http://tempuri.org/IPayLinq/GetClientTerminalLicensesUsedTotal")>  _
    Function GetClientTerminalLicensesUsedTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' The template comes back as a single String whose content is defined by the server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetPfwInstallationTemplate", ReplyAction:="http://tempuri.org/IPayLinq/GetPfwInstallationTemplate")>  _
    Function GetPfwInstallationTemplate(ByVal clientId As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetPfwInstallationTemplate", ReplyAction:="http://tempuri.org/IPayLinq/GetPfwInstallationTemplate")>  _
    Function GetPfwInstallationTemplateAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Returns an Integer computed by the server; installationId parameters elsewhere in this
    ''' contract are Integers of the same type.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetNextClientInstallationId", ReplyAction:="http://tempuri.org/IPayLinq/GetNextClientInstallationId")>  _
    Function GetNextClientInstallationId(ByVal clientId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetNextClientInstallationId", ReplyAction:="http://tempuri.org/IPayLinq/GetNextClientInstallationId")>  _
    Function GetNextClientInstallationIdAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' Version and last-update values travel as Strings, so their format is agreed with the server
    ''' rather than checked by the contract, and the String reply also has to be parsed by the
    ''' caller.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdateInfo", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateInfoResponse")>  _
    Function GetUpdateInfo(ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdateInfo", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateInfoResponse")>  _
    Function GetUpdateInfoAsync(ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Takes CustID and LocCode ahead of the same three strings as GetUpdateInfo; it has its own
    ''' Action, so the server treats it as a separate operation rather than an overload.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdateInfoExt", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateInfoExtResponse")>  _
    Function GetUpdateInfoExt(ByVal CustID As String, ByVal LocCode As String, ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdateInfoExt", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateInfoExtResponse")>  _
    Function GetUpdateInfoExtAsync(ByVal CustID As String, ByVal LocCode As String, ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Returns a Stream, so the reply body is read as the caller consumes it; the caller owns the
    ''' stream and should read it and dispose it when done.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdate", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateResponse")>  _
    Function GetUpdate(ByVal UpdatePackage As String) As System.IO.Stream
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdate", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdateResponse")>  _
    Function GetUpdateAsync(ByVal UpdatePackage As String) As System.Threading.Tasks.Task(Of System.IO.Stream)
    
    ''' <summary>
    ''' Also returns a Stream, but identifies the request by client, location, installation and a
    ''' three-part version passed as separate Integers instead of a package-name String.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdater", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdater")>  _
    Function GetUpdater(ByVal clientId As String, ByVal locationId As String, ByVal installationId As Integer, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer) As System.IO.Stream
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetUpdater", ReplyAction:="http://tempuri.org/IPayLinq/GetUpdater")>  _
    Function GetUpdaterAsync(ByVal clientId As String, ByVal locationId As String, ByVal installationId As Integer, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer) As System.Threading.Tasks.Task(Of System.IO.Stream)
    
    ''' <summary>
    ''' Returns raw bytes, which the serializer carries base64-encoded inside the XML message; the
    ''' contract says nothing about their layout.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLicenceInfo", ReplyAction:="http://tempuri.org/IPayLinq/GetLicenceInfoResponse")>  _
    Function GetLicenceInfo(ByVal compNo As String, ByVal LocID As String, ByVal RegID As String) As Byte()
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLicenceInfo", ReplyAction:="http://tempuri.org/IPayLinq/GetLicenceInfoResponse")>  _
    Function GetLicenceInfoAsync(ByVal compNo As String, ByVal LocID As String, ByVal RegID As String) As System.Threading.Tasks.Task(Of Byte())
    
    ''' <summary>
    ''' Parameters in this group are named compNo and LocID rather than clientId and locationId;
    ''' because names are part of the message, they must stay as written to match the server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocationLicense", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationLicenseResponse")>  _
    Function GetLocationLicense(ByVal compNo As String, ByVal LocID As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocationLicense", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationLicenseResponse")>  _
    Function GetLocationLicenseAsync(ByVal compNo As String, ByVal LocID As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Sends one configuration data contract and receives a different override data contract back,
    ''' so both types have to match the server's definitions.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostClientInstallationTerminalConfiguration", ReplyAction:="http://tempuri.org/IPayLinq/PostClientInstallationTerminalConfiguration")>  _
    Function PostClientInstallationTerminalConfiguration(ByVal terminalConfiguration As ca.renvolia.SynoRex.ClientInstallationTerminalConfiguration) As ca.renvolia.SynoRex.ClientInstallationTerminalConfigurationOverride
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostClientInstallationTerminalConfiguration", ReplyAction:="http://tempuri.org/IPayLinq/PostClientInstallationTerminalConfiguration")>  _
    Function PostClientInstallationTerminalConfigurationAsync(ByVal terminalConfiguration As ca.renvolia.SynoRex.ClientInstallationTerminalConfiguration) As System.Threading.Tasks.Task(Of ca.renvolia.SynoRex.ClientInstallationTerminalConfigurationOverride)
    
    ''' <summary>
    ''' AddLic and DelLic travel as two Strings in the same request, and the Boolean reply is the
    ''' only result the caller gets.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostLocationLicense", ReplyAction:="http://tempuri.org/IPayLinq/PostLocationLicenseResponse")>  _
    Function PostLocationLicense(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostLocationLicense", ReplyAction:="http://tempuri.org/IPayLinq/PostLocationLicenseResponse")>  _
    Function PostLocationLicenseAsync(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' Takes the four PostLocationLicense parameters followed by ProvCode and ProvVer, under its
    ''' own Action and ReplyAction.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostLocationLicenseExt", ReplyAction:="http://tempuri.org/IPayLinq/PostLocationLicenseExtResponse")>  _
    Function PostLocationLicenseExt(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String, ByVal ProvCode As String, ByVal ProvVer As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/PostLocationLicenseExt", ReplyAction:="http://tempuri.org/IPayLinq/PostLocationLicenseExtResponse")>  _
    Function PostLocationLicenseExtAsync(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String, ByVal ProvCode As String, ByVal ProvVer As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' The date comes back as a String rather than a Date, so reading it depends on the server's
    ''' text format, unlike GetLicenseExpiration, which returns a Date.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLastConnectDate", ReplyAction:="http://tempuri.org/IPayLinq/GetLastConnectDate")>  _
    Function GetLastConnectDate(ByVal clientId As String, ByVal installationId As Integer) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLastConnectDate", ReplyAction:="http://tempuri.org/IPayLinq/GetLastConnectDate")>  _
    Function GetLastConnectDateAsync(ByVal clientId As String, ByVal installationId As Integer) As System.Threading.Tasks.Task(Of String)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientName", ReplyAction:="http://tempuri.org/IPayLinq/GetClientName")>  _
    Function GetClientName(ByVal clientId As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientName", ReplyAction:="http://tempuri.org/IPayLinq/GetClientName")>  _
    Function GetClientNameAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Returns a Date, which the serializer converts from its XML date-time form in the reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLicenseExpiration", ReplyAction:="http://tempuri.org/IPayLinq/GetLicenseExpirationResponse")>  _
    Function GetLicenseExpiration(ByVal clientId As String) As Date
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLicenseExpiration", ReplyAction:="http://tempuri.org/IPayLinq/GetLicenseExpirationResponse")>  _
    Function GetLicenseExpirationAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Date)
    
    ''' <summary>
    ''' GetLocation and ValidateCustomer both take a compNo and compName pair and return a String
    ''' whose format is set by the server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocation", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationResponse")>  _
    Function GetLocation(ByVal compNo As String, ByVal compName As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocation", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationResponse")>  _
    Function GetLocationAsync(ByVal compNo As String, ByVal compName As String) As System.Threading.Tasks.Task(Of String)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocationHeader", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationHeaderResponse")>  _
    Function GetLocationHeader(ByVal compNo As String, ByVal LocCode As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetLocationHeader", ReplyAction:="http://tempuri.org/IPayLinq/GetLocationHeaderResponse")>  _
    Function GetLocationHeaderAsync(ByVal compNo As String, ByVal LocCode As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Takes no arguments and returns a Boolean from the server; a failed connection surfaces as an
    ''' exception from the channel, not as False.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/IsAlive", ReplyAction:="http://tempuri.org/IPayLinq/IsAlive")>  _
    Function IsAlive() As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/IsAlive", ReplyAction:="http://tempuri.org/IPayLinq/IsAlive")>  _
    Function IsAliveAsync() As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' installationNickname is sent in the same call as the location id, and the Boolean reply is
    ''' the only sign of the outcome.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/SetClientInstallationLocation", ReplyAction:="http://tempuri.org/IPayLinq/SetClientInstallationLocation")>  _
    Function SetClientInstallationLocation(ByVal clientId As String, ByVal installationId As Integer, ByVal locationId As String, ByVal installationNickname As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/SetClientInstallationLocation", ReplyAction:="http://tempuri.org/IPayLinq/SetClientInstallationLocation")>  _
    Function SetClientInstallationLocationAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal locationId As String, ByVal installationNickname As String) As System.Threading.Tasks.Task(Of Boolean)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateCustomer", ReplyAction:="http://tempuri.org/IPayLinq/ValidateCustomerResponse")>  _
    Function ValidateCustomer(ByVal compNo As String, ByVal compName As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateCustomer", ReplyAction:="http://tempuri.org/IPayLinq/ValidateCustomerResponse")>  _
    Function ValidateCustomerAsync(ByVal compNo As String, ByVal compName As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Takes and returns token data contracts instead of loose parameters, so adding a field means
    ''' changing those types on both client and server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateClientLicenseAndConfiguration", ReplyAction:="http://tempuri.org/IPayLinq/ValidateClientLicenseAndConfiguration")>  _
    Function ValidateClientLicenseAndConfiguration(ByVal validationToken As ca.renvolia.SynoRex.ClientInstallationValidationToken) As ca.renvolia.SynoRex.ClientInstallationValidationResponseToken
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateClientLicenseAndConfiguration", ReplyAction:="http://tempuri.org/IPayLinq/ValidateClientLicenseAndConfiguration")>  _
    Function ValidateClientLicenseAndConfigurationAsync(ByVal validationToken As ca.renvolia.SynoRex.ClientInstallationValidationToken) As System.Threading.Tasks.Task(Of ca.renvolia.SynoRex.ClientInstallationValidationResponseToken)
    
    ''' <summary>
    ''' The date travels as six Integers plus a Boolean rather than as a Date, so the caller splits
    ''' the value into parts and the contract checks none of them for range. The reply is an untyped
    ''' System.Array, so callers must know the element type and cast each element.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateLastConnectDate", ReplyAction:="http://tempuri.org/IPayLinq/ValidateLastConnectDate")>  _
    Function ValidateLastConnectDate(ByVal clientId As String, ByVal installationId As Integer, ByVal clientHasLastConnectDate As Boolean, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer) As System.Array
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateLastConnectDate", ReplyAction:="http://tempuri.org/IPayLinq/ValidateLastConnectDate")>  _
    Function ValidateLastConnectDateAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal clientHasLastConnectDate As Boolean, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer) As System.Threading.Tasks.Task(Of System.Array)
    
    ''' <summary>
    ''' The version is split into major, minor, release and build Integers here, while dllVersion
    ''' and lastUpdated stay Strings; the reply is a single String.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageName", ReplyAction:="http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameResponse")>  _
    Function GetSoftwareUpdatePackageName(ByVal clientId As String, ByVal locationId As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer, ByVal build As Integer, ByVal dllVersion As String, ByVal lastUpdated As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageName", ReplyAction:="http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameResponse")>  _
    Function GetSoftwareUpdatePackageNameAsync(ByVal clientId As String, ByVal locationId As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer, ByVal build As Integer, ByVal dllVersion As String, ByVal lastUpdated As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Sends only the authorization code, with no client or installation id, and returns a Boolean.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateAdminCode", ReplyAction:="http://tempuri.org/IPayLinq/ValidateAdminCode")>  _
    Function ValidateAdminCode(ByVal authorizationCode As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/ValidateAdminCode", ReplyAction:="http://tempuri.org/IPayLinq/ValidateAdminCode")>  _
    Function ValidateAdminCodeAsync(ByVal authorizationCode As String) As System.Threading.Tasks.Task(Of Boolean)
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetInstallationRestrictions", ReplyAction:="http://tempuri.org/IPayLinq/GetInstallationRestrictions")>  _
    Function GetInstallationRestrictions(ByVal clientId As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetInstallationRestrictions", ReplyAction:="http://tempuri.org/IPayLinq/GetInstallationRestrictions")>  _
    Function GetInstallationRestrictionsAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' Unlike the client-wide total operations, this one takes a locationId as well and returns an
    ''' Integer for that client and location pair.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining")>  _
    Function GetClientLocationTerminalLicensesRemaining(ByVal clientId As String, ByVal locationId As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining", ReplyAction:="http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining")>  _
    Function GetClientLocationTerminalLicensesRemainingAsync(ByVal clientId As String, ByVal locationId As String) As System.Threading.Tasks.Task(Of Integer)
    
End Interface
