Imports System.IO
Imports System.ServiceModel

''' <summary>
''' Typed client for the service contract. Each member passes its arguments unchanged to
''' ClientBase.Channel and returns the reply as is, so all checks and business rules run on the
''' service side. Because of DebuggerStepThrough, the debugger steps over these members instead of
''' into them. Communication errors, timeouts and service faults are not caught anywhere in the
''' class, so they reach the caller.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class PayLinqClient
    Inherits System.ServiceModel.ClientBase(Of PayLTool.IPayLinq)
    Implements PayLTool.IPayLinq
    
    ''' <summary>
    ''' Takes the binding and address from the application configuration. ClientBase needs exactly
    ''' one client endpoint for this contract there; otherwise construction fails.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Uses the configured client endpoint whose name equals endpointConfigurationName, so the name
    ''' must match the configuration exactly.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Keeps the binding of the named configured endpoint but swaps in remoteAddress, given as a
    ''' URI string, so one configuration entry can reach several servers.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Works like the string overload, but the replacement address is already an EndpointAddress,
    ''' so headers or identity set on it travel along.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Needs no configuration file at all: the caller supplies both the binding and the address in
    ''' code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Synchronous: blocks until the service replies. The first call on an instance opens the
    ''' channel, and the Boolean is exactly what the service returned.
    ''' </summary>
    Public Function AuthorizeInstallation(ByVal clientId As String, ByVal installationId As Integer, ByVal authorizationCode As String) As Boolean Implements PayLTool.IPayLinq.AuthorizeInstallation
        Return MyBase.Channel.AuthorizeInstallation(clientId, installationId, authorizationCode)
    End Function
    
    ''' <summary>
    ''' Task-based twin of AuthorizeInstallation. A failure here shows up when the task is awaited,
    ''' not when this method returns.
    ''' </summary>
    Public Function AuthorizeInstallationAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal authorizationCode As String) As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.AuthorizeInstallationAsync
        Return MyBase.Channel.AuthorizeInstallationAsync(clientId, installationId, authorizationCode)
    End Function
    
    ''' <summary>
    ''' Returns the service's list of location objects for the client. What an unknown client
    ''' produces (an empty list or Nothing) is decided by the service, not here.
    ''' </summary>
    Public Function GetClientLocations(ByVal clientId As String, ByVal clientName As String) As System.Collections.Generic.List(Of Global.ca.renvolia.SynoRex.RenvoliaClientLocation) Implements PayLTool.IPayLinq.GetClientLocations
        Return MyBase.Channel.GetClientLocations(clientId, clientName)
    End Function
    
    ''' <summary>
    ''' Async form of GetClientLocations; the list becomes available when the task completes.
    ''' </summary>
    Public Function GetClientLocationsAsync(ByVal clientId As String, ByVal clientName As String) As System.Threading.Tasks.Task(Of System.Collections.Generic.List(Of Global.ca.renvolia.SynoRex.RenvoliaClientLocation)) Implements PayLTool.IPayLinq.GetClientLocationsAsync
        Return MyBase.Channel.GetClientLocationsAsync(clientId, clientName)
    End Function
    
    ''' <summary>
    ''' Same lookup as GetClientLocations, but the reply is a single string whose format is set by
    ''' the service and must be parsed by callers.
    ''' </summary>
    Public Function GetClientLocationIds(ByVal clientId As String, ByVal clientName As String) As String Implements PayLTool.IPayLinq.GetClientLocationIds
        Return MyBase.Channel.GetClientLocationIds(clientId, clientName)
    End Function
    
    ''' <summary>
    ''' Async form of GetClientLocationIds; the string is returned untouched.
    ''' </summary>
    Public Function GetClientLocationIdsAsync(ByVal clientId As String, ByVal clientName As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetClientLocationIdsAsync
        Return MyBase.Channel.GetClientLocationIdsAsync(clientId, clientName)
    End Function
    
    ''' <summary>
    ''' Total, available and used counts are three separate round trips. Values read by consecutive
    ''' calls can therefore reflect different server states, and nothing here checks that used plus
    ''' available equals total.
    ''' </summary>
    Public Function GetClientTerminalLicensesTotal(ByVal clientId As String) As Integer Implements PayLTool.IPayLinq.GetClientTerminalLicensesTotal
        Return MyBase.Channel.GetClientTerminalLicensesTotal(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of the total-licenses counter.
    ''' </summary>
    Public Function GetClientTerminalLicensesTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer) Implements PayLTool.IPayLinq.GetClientTerminalLicensesTotalAsync
        Return MyBase.Channel.GetClientTerminalLicensesTotalAsync(clientId)
    End Function
    
    ''' <summary>
    ''' The available count comes straight from the service; it is not derived on this side from the
    ''' total and used counts.
    ''' </summary>
    Public Function GetClientTerminalLicensesAvailableTotal(ByVal clientId As String) As Integer Implements PayLTool.IPayLinq.GetClientTerminalLicensesAvailableTotal
        Return MyBase.Channel.GetClientTerminalLicensesAvailableTotal(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of the available-licenses counter.
    ''' </summary>
    Public Function GetClientTerminalLicensesAvailableTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer) Implements PayLTool.IPayLinq.GetClientTerminalLicensesAvailableTotalAsync
        Return MyBase.Channel.GetClientTerminalLicensesAvailableTotalAsync(clientId)
    End Function
    
    ''' <summary>
    ''' The used count, again read independently of the other two counters.
    ''' </summary>
    Public Function GetClientTerminalLicensesUsedTotal(ByVal clientId As String) As Integer Implements PayLTool.IPayLinq.GetClientTerminalLicensesUsedTotal
        Return MyBase.Channel.GetClientTerminalLicensesUsedTotal(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of the used-licenses counter.
    ''' </summary>
    Public Function GetClientTerminalLicensesUsedTotalAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer) Implements PayLTool.IPayLinq.GetClientTerminalLicensesUsedTotalAsync
        Return MyBase.Channel.GetClientTerminalLicensesUsedTotalAsync(clientId)
    End Function
    
    ''' <summary>
    ''' The date comes back as a String, not a Date, so parsing it and choosing its culture is left
    ''' to the caller.
    ''' </summary>
    Public Function GetLastConnectDate(ByVal clientId As String, ByVal installationId As Integer) As String Implements PayLTool.IPayLinq.GetLastConnectDate
        Return MyBase.Channel.GetLastConnectDate(clientId, installationId)
    End Function
    
    ''' <summary>
    ''' Async form of GetLastConnectDate; the string arrives unparsed.
    ''' </summary>
    Public Function GetLastConnectDateAsync(ByVal clientId As String, ByVal installationId As Integer) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetLastConnectDateAsync
        Return MyBase.Channel.GetLastConnectDateAsync(clientId, installationId)
    End Function
    
    ''' <summary>
    ''' The next id is produced by the service; nothing on this side reserves or remembers it
    ''' between calls.
    ''' </summary>
    Public Function GetNextClientInstallationId(ByVal clientId As String) As Integer Implements PayLTool.IPayLinq.GetNextClientInstallationId
        Return MyBase.Channel.GetNextClientInstallationId(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of GetNextClientInstallationId.
    ''' </summary>
    Public Function GetNextClientInstallationIdAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Integer) Implements PayLTool.IPayLinq.GetNextClientInstallationIdAsync
        Return MyBase.Channel.GetNextClientInstallationIdAsync(clientId)
    End Function
    
    ''' <summary>
    ''' All three version values are sent as plain strings with no format check here; the service
    ''' decides what the reply string means.
    ''' </summary>
    Public Function GetUpdateInfo(ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As String Implements PayLTool.IPayLinq.GetUpdateInfo
        Return MyBase.Channel.GetUpdateInfo(PayLinqVer, DllVersion, LastUpdated)
    End Function
    
    ''' <summary>
    ''' Async form of GetUpdateInfo with the same three string arguments.
    ''' </summary>
    Public Function GetUpdateInfoAsync(ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetUpdateInfoAsync
        Return MyBase.Channel.GetUpdateInfoAsync(PayLinqVer, DllVersion, LastUpdated)
    End Function
    
    ''' <summary>
    ''' Sends a customer code and a location code first, then the same three version strings that
    ''' GetUpdateInfo takes.
    ''' </summary>
    Public Function GetUpdateInfoExt(ByVal CustID As String, ByVal LocCode As String, ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As String Implements PayLTool.IPayLinq.GetUpdateInfoExt
        Return MyBase.Channel.GetUpdateInfoExt(CustID, LocCode, PayLinqVer, DllVersion, LastUpdated)
    End Function
    
    ''' <summary>
    ''' Async form of GetUpdateInfoExt; the argument order is the same as in the synchronous call.
    ''' </summary>
    Public Function GetUpdateInfoExtAsync(ByVal CustID As String, ByVal LocCode As String, ByVal PayLinqVer As String, ByVal DllVersion As String, ByVal LastUpdated As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetUpdateInfoExtAsync
        Return MyBase.Channel.GetUpdateInfoExtAsync(CustID, LocCode, PayLinqVer, DllVersion, LastUpdated)
    End Function
    
    ''' <summary>
    ''' Returns the reply body as a Stream, which the caller must read and dispose. The content has
    ''' to fit within the MaxReceivedMessageSize of the binding in use, or the receive fails.
    ''' </summary>
    Public Function GetUpdate(ByVal UpdatePackage As String) As System.IO.Stream Implements PayLTool.IPayLinq.GetUpdate
        Return MyBase.Channel.GetUpdate(UpdatePackage)
    End Function
    
    ''' <summary>
    ''' Async form of GetUpdate; the same stream ownership and size limit apply once the task
    ''' completes.
    ''' </summary>
    Public Function GetUpdateAsync(ByVal UpdatePackage As String) As System.Threading.Tasks.Task(Of System.IO.Stream) Implements PayLTool.IPayLinq.GetUpdateAsync
        Return MyBase.Channel.GetUpdateAsync(UpdatePackage)
    End Function
    
    ''' <summary>
    ''' The version travels as three separate integers (major, minor and release). The result is a
    ''' Stream under the same rules as GetUpdate.
    ''' </summary>
    Public Function GetUpdater(ByVal clientId As String, ByVal locationId As String, ByVal installationId As Integer, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer) As System.IO.Stream Implements PayLTool.IPayLinq.GetUpdater
        Return MyBase.Channel.GetUpdater(clientId, locationId, installationId, majorVersion, minorVersion, release)
    End Function
    
    ''' <summary>
    ''' Async form of GetUpdater with the same six arguments in the same order.
    ''' </summary>
    Public Function GetUpdaterAsync(ByVal clientId As String, ByVal locationId As String, ByVal installationId As Integer, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer) As System.Threading.Tasks.Task(Of System.IO.Stream) Implements PayLTool.IPayLinq.GetUpdaterAsync
        Return MyBase.Channel.GetUpdaterAsync(clientId, locationId, installationId, majorVersion, minorVersion, release)
    End Function
    
    ''' <summary>
    ''' The reply is a raw byte array; how its contents are laid out is for the caller to interpret.
    ''' </summary>
    Public Function GetLicenceInfo(ByVal compNo As String, ByVal LocID As String, ByVal RegID As String) As Byte() Implements PayLTool.IPayLinq.GetLicenceInfo
        Return MyBase.Channel.GetLicenceInfo(compNo, LocID, RegID)
    End Function
    
    ''' <summary>
    ''' Async form of GetLicenceInfo.
    ''' </summary>
    Public Function GetLicenceInfoAsync(ByVal compNo As String, ByVal LocID As String, ByVal RegID As String) As System.Threading.Tasks.Task(Of Byte()) Implements PayLTool.IPayLinq.GetLicenceInfoAsync
        Return MyBase.Channel.GetLicenceInfoAsync(compNo, LocID, RegID)
    End Function
    
    ''' <summary>
    ''' Returns the location's license data as a single string from the service.
    ''' </summary>
    Public Function GetLocationLicense(ByVal compNo As String, ByVal LocID As String) As String Implements PayLTool.IPayLinq.GetLocationLicense
        Return MyBase.Channel.GetLocationLicense(compNo, LocID)
    End Function
    
    ''' <summary>
    ''' Async form of GetLocationLicense.
    ''' </summary>
    Public Function GetLocationLicenseAsync(ByVal compNo As String, ByVal LocID As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetLocationLicenseAsync
        Return MyBase.Channel.GetLocationLicenseAsync(compNo, LocID)
    End Function
    
    ''' <summary>
    ''' Sends a whole configuration object and receives a separate override object back. Whether and
    ''' how to apply that override is up to the caller.
    ''' </summary>
    Public Function PostClientInstallationTerminalConfiguration(ByVal terminalConfiguration As Global.ca.renvolia.SynoRex.ClientInstallationTerminalConfiguration) As Global.ca.renvolia.SynoRex.ClientInstallationTerminalConfigurationOverride Implements PayLTool.IPayLinq.PostClientInstallationTerminalConfiguration
        Return MyBase.Channel.PostClientInstallationTerminalConfiguration(terminalConfiguration)
    End Function
    
    ''' <summary>
    ''' Async form of PostClientInstallationTerminalConfiguration.
    ''' </summary>
    Public Function PostClientInstallationTerminalConfigurationAsync(ByVal terminalConfiguration As Global.ca.renvolia.SynoRex.ClientInstallationTerminalConfiguration) As System.Threading.Tasks.Task(Of Global.ca.renvolia.SynoRex.ClientInstallationTerminalConfigurationOverride) Implements PayLTool.IPayLinq.PostClientInstallationTerminalConfigurationAsync
        Return MyBase.Channel.PostClientInstallationTerminalConfigurationAsync(terminalConfiguration)
    End Function
    
    ''' <summary>
    ''' AddLic and DelLic are both plain strings; the Boolean is the service's own report of whether
    ''' the update succeeded.
    ''' </summary>
    Public Function PostLocationLicense(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String) As Boolean Implements PayLTool.IPayLinq.PostLocationLicense
        Return MyBase.Channel.PostLocationLicense(compNo, LocID, AddLic, DelLic)
    End Function
    
    ''' <summary>
    ''' Async form of PostLocationLicense.
    ''' </summary>
    Public Function PostLocationLicenseAsync(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String) As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.PostLocationLicenseAsync
        Return MyBase.Channel.PostLocationLicenseAsync(compNo, LocID, AddLic, DelLic)
    End Function
    
    ''' <summary>
    ''' Same as PostLocationLicense, with ProvCode and ProvVer added after the two license strings.
    ''' </summary>
    Public Function PostLocationLicenseExt(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String, ByVal ProvCode As String, ByVal ProvVer As String) As Boolean Implements PayLTool.IPayLinq.PostLocationLicenseExt
        Return MyBase.Channel.PostLocationLicenseExt(compNo, LocID, AddLic, DelLic, ProvCode, ProvVer)
    End Function
    
    ''' <summary>
    ''' Async form of PostLocationLicenseExt.
    ''' </summary>
    Public Function PostLocationLicenseExtAsync(ByVal compNo As String, ByVal LocID As String, ByVal AddLic As String, ByVal DelLic As String, ByVal ProvCode As String, ByVal ProvVer As String) As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.PostLocationLicenseExtAsync
        Return MyBase.Channel.PostLocationLicenseExtAsync(compNo, LocID, AddLic, DelLic, ProvCode, ProvVer)
    End Function
    
    ''' <summary>
    ''' Looks up the client's name by id on the service.
    ''' </summary>
    Public Function GetClientName(ByVal clientId As String) As String Implements PayLTool.IPayLinq.GetClientName
        Return MyBase.Channel.GetClientName(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of GetClientName.
    ''' </summary>
    Public Function GetClientNameAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetClientNameAsync
        Return MyBase.Channel.GetClientNameAsync(clientId)
    End Function
    
    ''' <summary>
    ''' Takes a number and a name, like ValidateCustomer, and returns the service's string reply.
    ''' </summary>
    Public Function GetLocation(ByVal compNo As String, ByVal compName As String) As String Implements PayLTool.IPayLinq.GetLocation
        Return MyBase.Channel.GetLocation(compNo, compName)
    End Function
    
    ''' <summary>
    ''' Async form of GetLocation.
    ''' </summary>
    Public Function GetLocationAsync(ByVal compNo As String, ByVal compName As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetLocationAsync
        Return MyBase.Channel.GetLocationAsync(compNo, compName)
    End Function
    
    ''' <summary>
    ''' Returns the template as a single string for the given client id.
    ''' </summary>
    Public Function GetPfwInstallationTemplate(ByVal clientID As String) As String Implements PayLTool.IPayLinq.GetPfwInstallationTemplate
        Return MyBase.Channel.GetPfwInstallationTemplate(clientID)
    End Function
    
    ''' <summary>
    ''' Async form of GetPfwInstallationTemplate.
    ''' </summary>
    Public Function GetPfwInstallationTemplateAsync(ByVal clientID As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetPfwInstallationTemplateAsync
        Return MyBase.Channel.GetPfwInstallationTemplateAsync(clientID)
    End Function
    
    ''' <summary>
    ''' If the endpoint is unreachable this call throws rather than returning False, so a caller
    ''' that uses it as a connectivity check must catch exceptions and treat them as offline.
    ''' </summary>
    Public Function IsAlive() As Boolean Implements PayLTool.IPayLinq.IsAlive
        Return MyBase.Channel.IsAlive
    End Function
    
    ''' <summary>
    ''' Async form of IsAlive; an unreachable endpoint faults the task instead of yielding False.
    ''' </summary>
    Public Function IsAliveAsync() As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.IsAliveAsync
        Return MyBase.Channel.IsAliveAsync
    End Function
    
    ''' <summary>
    ''' Sends the location and a nickname for one installation; the Boolean is the service's success
    ''' flag.
    ''' </summary>
    Public Function SetClientInstallationLocation(ByVal clientId As String, ByVal installationId As Integer, ByVal locationId As String, ByVal installationNickname As String) As Boolean Implements PayLTool.IPayLinq.SetClientInstallationLocation
        Return MyBase.Channel.SetClientInstallationLocation(clientId, installationId, locationId, installationNickname)
    End Function
    
    ''' <summary>
    ''' Async form of SetClientInstallationLocation.
    ''' </summary>
    Public Function SetClientInstallationLocationAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal locationId As String, ByVal installationNickname As String) As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.SetClientInstallationLocationAsync
        Return MyBase.Channel.SetClientInstallationLocationAsync(clientId, installationId, locationId, installationNickname)
    End Function
    
    ''' <summary>
    ''' The result is a String, not a Boolean, so what counts as a valid customer depends on how
    ''' callers read the reply.
    ''' </summary>
    Public Function ValidateCustomer(ByVal compNo As String, ByVal compName As String) As String Implements PayLTool.IPayLinq.ValidateCustomer
        Return MyBase.Channel.ValidateCustomer(compNo, compName)
    End Function
    
    ''' <summary>
    ''' Async form of ValidateCustomer.
    ''' </summary>
    Public Function ValidateCustomerAsync(ByVal compNo As String, ByVal compName As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.ValidateCustomerAsync
        Return MyBase.Channel.ValidateCustomerAsync(compNo, compName)
    End Function
    
    ''' <summary>
    ''' Returns a Date as deserialized from the service reply; no time-zone conversion is applied
    ''' here.
    ''' </summary>
    Public Function GetLicenseExpiration(ByVal clientId As String) As Date Implements PayLTool.IPayLinq.GetLicenseExpiration
        Return MyBase.Channel.GetLicenseExpiration(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of GetLicenseExpiration.
    ''' </summary>
    Public Function GetLicenseExpirationAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of Date) Implements PayLTool.IPayLinq.GetLicenseExpirationAsync
        Return MyBase.Channel.GetLicenseExpirationAsync(clientId)
    End Function
    
    ''' <summary>
    ''' Returns header text for the given company number and location code.
    ''' </summary>
    Public Function GetLocationHeader(ByVal compNo As String, ByVal LocCode As String) As String Implements PayLTool.IPayLinq.GetLocationHeader
        Return MyBase.Channel.GetLocationHeader(compNo, LocCode)
    End Function
    
    ''' <summary>
    ''' Async form of GetLocationHeader.
    ''' </summary>
    Public Function GetLocationHeaderAsync(ByVal compNo As String, ByVal LocCode As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetLocationHeaderAsync
        Return MyBase.Channel.GetLocationHeaderAsync(compNo, LocCode)
    End Function
    
    ''' <summary>
    ''' One round trip carries a single token in and a single response token out, covering both the
    ''' license and configuration checks named in the method.
    ''' </summary>
    Public Function ValidateClientLicenseAndConfiguration(ByVal validationToken As Global.ca.renvolia.SynoRex.ClientInstallationValidationToken) As Global.ca.renvolia.SynoRex.ClientInstallationValidationResponseToken Implements PayLTool.IPayLinq.ValidateClientLicenseAndConfiguration
        Return MyBase.Channel.ValidateClientLicenseAndConfiguration(validationToken)
    End Function
    
    ''' <summary>
    ''' Async form of ValidateClientLicenseAndConfiguration.
    ''' </summary>
    Public Function ValidateClientLicenseAndConfigurationAsync(ByVal validationToken As Global.ca.renvolia.SynoRex.ClientInstallationValidationToken) As System.Threading.Tasks.Task(Of Global.ca.renvolia.SynoRex.ClientInstallationValidationResponseToken) Implements PayLTool.IPayLinq.ValidateClientLicenseAndConfigurationAsync
        Return MyBase.Channel.ValidateClientLicenseAndConfigurationAsync(validationToken)
    End Function
    
    ''' <summary>
    ''' The timestamp is split into six integers next to a flag. When the flag is False, the date
    ''' fields must still be filled with some integers. The result is an untyped Array, so callers
    ''' must know its element type and length.
    ''' </summary>
    Public Function ValidateLastConnectDate(ByVal clientId As String, ByVal installationId As Integer, ByVal clientHasLastConnectDate As Boolean, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer) As Array Implements PayLTool.IPayLinq.ValidateLastConnectDate
        Return MyBase.Channel.ValidateLastConnectDate(clientId, installationId, clientHasLastConnectDate, year, month, day, hour, minute, second)
    End Function
    
    ''' <summary>
    ''' Async form of ValidateLastConnectDate, with the same nine arguments.
    ''' </summary>
    Public Function ValidateLastConnectDateAsync(ByVal clientId As String, ByVal installationId As Integer, ByVal clientHasLastConnectDate As Boolean, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer) As System.Threading.Tasks.Task(Of Array) Implements PayLTool.IPayLinq.ValidateLastConnectDateAsync
        Return MyBase.Channel.ValidateLastConnectDateAsync(clientId, installationId, clientHasLastConnectDate, year, month, day, hour, minute, second)
    End Function
    
    ''' <summary>
    ''' The version goes out as four integers plus separate DLL-version and last-updated strings;
    ''' the reply is a single string.
    ''' </summary>
    Public Function GetSoftwareUpdatePackageName(ByVal clientId As String, ByVal locationId As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer, ByVal build As Integer, ByVal dllVersion As String, ByVal lastUpdated As String) As String Implements PayLTool.IPayLinq.GetSoftwareUpdatePackageName
        Return MyBase.Channel.GetSoftwareUpdatePackageName(clientId, locationId, majorVersion, minorVersion, release, build, dllVersion, lastUpdated)
    End Function
    
    ''' <summary>
    ''' Async form of GetSoftwareUpdatePackageName.
    ''' </summary>
    Public Function GetSoftwareUpdatePackageNameAsync(ByVal clientId As String, ByVal locationId As String, ByVal majorVersion As Integer, ByVal minorVersion As Integer, ByVal release As Integer, ByVal build As Integer, ByVal dllVersion As String, ByVal lastUpdated As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetSoftwareUpdatePackageNameAsync
        Return MyBase.Channel.GetSoftwareUpdatePackageNameAsync(clientId, locationId, majorVersion, minorVersion, release, build, dllVersion, lastUpdated)
    End Function
    
    ''' <summary>
    ''' Only the code is sent; there is no client id, so the check does not depend on which client
    ''' asks.
    ''' </summary>
    Public Function ValidateAdminCode(ByVal authorizationCode As String) As Boolean Implements PayLTool.IPayLinq.ValidateAdminCode
        Return MyBase.Channel.ValidateAdminCode(authorizationCode)
    End Function
    
    ''' <summary>
    ''' Async form of ValidateAdminCode.
    ''' </summary>
    Public Function ValidateAdminCodeAsync(ByVal authorizationCode As String) As System.Threading.Tasks.Task(Of Boolean) Implements PayLTool.IPayLinq.ValidateAdminCodeAsync
        Return MyBase.Channel.ValidateAdminCodeAsync(authorizationCode)
    End Function
    
    ''' <summary>
    ''' Returns the client's restrictions as one string; parsing them is left to the caller.
    ''' </summary>
    Public Function GetInstallationRestrictions(ByVal clientId As String) As String Implements PayLTool.IPayLinq.GetInstallationRestrictions
        Return MyBase.Channel.GetInstallationRestrictions(clientId)
    End Function
    
    ''' <summary>
    ''' Async form of GetInstallationRestrictions.
    ''' </summary>
    Public Function GetInstallationRestrictionsAsync(ByVal clientId As String) As System.Threading.Tasks.Task(Of String) Implements PayLTool.IPayLinq.GetInstallationRestrictionsAsync
        Return MyBase.Channel.GetInstallationRestrictionsAsync(clientId)
    End Function
    
    ''' <summary>
    ''' Counts what remains for a single location, unlike the client-wide counters above, which take
    ''' only a client id.
    ''' </summary>
    Public Function GetClientLocationTerminalLicensesRemaining(ByVal clientId As String, ByVal locationId As String) As Integer Implements PayLTool.IPayLinq.GetClientLocationTerminalLicensesRemaining
        Return MyBase.Channel.GetClientLocationTerminalLicensesRemaining(clientId, locationId)
    End Function
    
    ''' <summary>
    ''' Async form of GetClientLocationTerminalLicensesRemaining.
    ''' </summary>
    Public Function GetClientLocationTerminalLicensesRemainingAsync(ByVal clientId As String, ByVal locationId As String) As System.Threading.Tasks.Task(Of Integer) Implements PayLTool.IPayLinq.GetClientLocationTerminalLicensesRemainingAsync
        Return MyBase.Channel.GetClientLocationTerminalLicensesRemainingAsync(clientId, locationId)
    End Function
End Class
