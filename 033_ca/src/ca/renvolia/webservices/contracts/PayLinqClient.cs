namespace ca.renvolia.webservices.contracts {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class PayLinqClient : System.ServiceModel.ClientBase<IPayLinq>, IPayLinq {
        
        public PayLinqClient() {
        }
        
        public PayLinqClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public PayLinqClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public PayLinqClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public PayLinqClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public bool AssignClientInvoiceEmailTemplates(string clientId, System.Guid emailTemplateNewLicense, System.Guid emailTemplateRenewal) {
            return base.Channel.AssignClientInvoiceEmailTemplates(clientId, emailTemplateNewLicense, emailTemplateRenewal);
        }
        
        public System.Threading.Tasks.Task<bool> AssignClientInvoiceEmailTemplatesAsync(string clientId, System.Guid emailTemplateNewLicense, System.Guid emailTemplateRenewal) {
            return base.Channel.AssignClientInvoiceEmailTemplatesAsync(clientId, emailTemplateNewLicense, emailTemplateRenewal);
        }
        
        public bool AuthorizeInstallation(string clientId, int installationId, string token) {
            return base.Channel.AuthorizeInstallation(clientId, installationId, token);
        }
        
        public System.Threading.Tasks.Task<bool> AuthorizeInstallationAsync(string clientId, int installationId, string token) {
            return base.Channel.AuthorizeInstallationAsync(clientId, installationId, token);
        }
        
        public bool ClientInstallationLastConnectDateMatch(string clientId, int installationId, int year, int month, int day, int hour, int minute, int second) {
            return base.Channel.ClientInstallationLastConnectDateMatch(clientId, installationId, year, month, day, hour, minute, second);
        }
        
        public System.Threading.Tasks.Task<bool> ClientInstallationLastConnectDateMatchAsync(string clientId, int installationId, int year, int month, int day, int hour, int minute, int second) {
            return base.Channel.ClientInstallationLastConnectDateMatchAsync(clientId, installationId, year, month, day, hour, minute, second);
        }
        
        public bool DeleteEmailTemplate(System.Guid guid) {
            return base.Channel.DeleteEmailTemplate(guid);
        }
        
        public System.Threading.Tasks.Task<bool> DeleteEmailTemplateAsync(System.Guid guid) {
            return base.Channel.DeleteEmailTemplateAsync(guid);
        }
        
        public bool IsAlive() {
            return base.Channel.IsAlive();
        }
        
        public System.Threading.Tasks.Task<bool> IsAliveAsync() {
            return base.Channel.IsAliveAsync();
        }
        
        public bool IsLicenseExpirationDateValid(string clientId) {
            return base.Channel.IsLicenseExpirationDateValid(clientId);
        }
        
        public System.Threading.Tasks.Task<bool> IsLicenseExpirationDateValidAsync(string clientId) {
            return base.Channel.IsLicenseExpirationDateValidAsync(clientId);
        }
        
        public System.Collections.Generic.Dictionary<string, System.DateTime> ValidateSeasonalLicensing(string clientId) {
            return base.Channel.ValidateSeasonalLicensing(clientId);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, System.DateTime>> ValidateSeasonalLicensingAsync(string clientId) {
            return base.Channel.ValidateSeasonalLicensingAsync(clientId);
        }
        
        public string GetClientInstallationTerminalUpdates(string clientId, int locationId) {
            return base.Channel.GetClientInstallationTerminalUpdates(clientId, locationId);
        }
        
        public System.Threading.Tasks.Task<string> GetClientInstallationTerminalUpdatesAsync(string clientId, int locationId) {
            return base.Channel.GetClientInstallationTerminalUpdatesAsync(clientId, locationId);
        }
        
        public byte[] GetLicenceInfo(string compNo, string LocID, string RegID) {
            return base.Channel.GetLicenceInfo(compNo, LocID, RegID);
        }
        
        public System.Threading.Tasks.Task<byte[]> GetLicenceInfoAsync(string compNo, string LocID, string RegID) {
            return base.Channel.GetLicenceInfoAsync(compNo, LocID, RegID);
        }
        
        public string GetLocation(string compNo, string compName) {
            return base.Channel.GetLocation(compNo, compName);
        }
        
        public System.Threading.Tasks.Task<string> GetLocationAsync(string compNo, string compName) {
            return base.Channel.GetLocationAsync(compNo, compName);
        }
        
        public string GetLocationLicense(string compNo, string LocID) {
            return base.Channel.GetLocationLicense(compNo, LocID);
        }
        
        public System.Threading.Tasks.Task<string> GetLocationLicenseAsync(string compNo, string LocID) {
            return base.Channel.GetLocationLicenseAsync(compNo, LocID);
        }
        
        public System.IO.Stream GetSoftwareUpdateArchive(string archiveName) {
            return base.Channel.GetSoftwareUpdateArchive(archiveName);
        }
        
        public System.Threading.Tasks.Task<System.IO.Stream> GetSoftwareUpdateArchiveAsync(string archiveName) {
            return base.Channel.GetSoftwareUpdateArchiveAsync(archiveName);
        }
        
        public System.Nullable<System.DateTime> GetLicenseExpiration(string clientId) {
            return base.Channel.GetLicenseExpiration(clientId);
        }
        
        public System.Threading.Tasks.Task<System.Nullable<System.DateTime>> GetLicenseExpirationAsync(string clientId) {
            return base.Channel.GetLicenseExpirationAsync(clientId);
        }
        
        public int GetClientLocationTerminalLicensesRemaining(string clientId, string locationId) {
            return base.Channel.GetClientLocationTerminalLicensesRemaining(clientId, locationId);
        }
        
        public System.Threading.Tasks.Task<int> GetClientLocationTerminalLicensesRemainingAsync(string clientId, string locationId) {
            return base.Channel.GetClientLocationTerminalLicensesRemainingAsync(clientId, locationId);
        }
        
        public string GetClientLocationsXML(string clientId) {
            return base.Channel.GetClientLocationsXML(clientId);
        }
        
        public System.Threading.Tasks.Task<string> GetClientLocationsXMLAsync(string clientId) {
            return base.Channel.GetClientLocationsXMLAsync(clientId);
        }
        
        public System.IO.Stream GetUpdate(string UpdatePackage) {
            return base.Channel.GetUpdate(UpdatePackage);
        }
        
        public System.Threading.Tasks.Task<System.IO.Stream> GetUpdateAsync(string UpdatePackage) {
            return base.Channel.GetUpdateAsync(UpdatePackage);
        }
        
        public System.IO.Stream GetUpdater(string clientId, string locationId, int installationId, int majorVersion, int minorVersion, int release) {
            return base.Channel.GetUpdater(clientId, locationId, installationId, majorVersion, minorVersion, release);
        }
        
        public System.Threading.Tasks.Task<System.IO.Stream> GetUpdaterAsync(string clientId, string locationId, int installationId, int majorVersion, int minorVersion, int release) {
            return base.Channel.GetUpdaterAsync(clientId, locationId, installationId, majorVersion, minorVersion, release);
        }
        
        public int GetNextClientInstallationId(string clientId) {
            return base.Channel.GetNextClientInstallationId(clientId);
        }
        
        public System.Threading.Tasks.Task<int> GetNextClientInstallationIdAsync(string clientId) {
            return base.Channel.GetNextClientInstallationIdAsync(clientId);
        }
        
        public string GetUpdateInfo(string PayLinqVer, string DllVersion, string LastUpdated) {
            return base.Channel.GetUpdateInfo(PayLinqVer, DllVersion, LastUpdated);
        }
        
        public System.Threading.Tasks.Task<string> GetUpdateInfoAsync(string PayLinqVer, string DllVersion, string LastUpdated) {
            return base.Channel.GetUpdateInfoAsync(PayLinqVer, DllVersion, LastUpdated);
        }
        
        public string GetPfwInstallationTemplate(string clientId) {
            return base.Channel.GetPfwInstallationTemplate(clientId);
        }
        
        public System.Threading.Tasks.Task<string> GetPfwInstallationTemplateAsync(string clientId) {
            return base.Channel.GetPfwInstallationTemplateAsync(clientId);
        }
        
        public string GetUpdateInfoExt(string CustID, string LocCode, string PayLinqVer, string DllVersion, string LastUpdated) {
            return base.Channel.GetUpdateInfoExt(CustID, LocCode, PayLinqVer, DllVersion, LastUpdated);
        }
        
        public string GetSoftwareUpdatePackageName(string clientId, string locationId, int majorVersion, int minorVersion, int release, int renvoliaBuild, string dllVersion, string lastUpdated) {
            return base.Channel.GetSoftwareUpdatePackageName(clientId, locationId, majorVersion, minorVersion, release, renvoliaBuild, dllVersion, lastUpdated);
        }
        
        public System.Threading.Tasks.Task<string> GetSoftwareUpdatePackageNameAsync(string clientId, string locationId, int majorVersion, int minorVersion, int release, int renvoliaBuild, string dllVersion, string lastUpdated) {
            return base.Channel.GetSoftwareUpdatePackageNameAsync(clientId, locationId, majorVersion, minorVersion, release, renvoliaBuild, dllVersion, lastUpdated);
        }
        
        public string GetSoftwareUpdatePackageNameExt(string clientId, string machineName, int installationId, string locationId, int majorVersion, int minorVersion, int release, int renvoliaBuild, string dllVersion, string lastUpdated) {
            return base.Channel.GetSoftwareUpdatePackageNameExt(clientId, machineName, installationId, locationId, majorVersion, minorVersion, release, renvoliaBuild, dllVersion, lastUpdated);
        }
        
        public System.Threading.Tasks.Task<string> GetSoftwareUpdatePackageNameExtAsync(string clientId, string machineName, int installationId, string locationId, int majorVersion, int minorVersion, int release, int renvoliaBuild, string dllVersion, string lastUpdated) {
            return base.Channel.GetSoftwareUpdatePackageNameExtAsync(clientId, machineName, installationId, locationId, majorVersion, minorVersion, release, renvoliaBuild, dllVersion, lastUpdated);
        }
        
        public System.Threading.Tasks.Task<string> GetUpdateInfoExtAsync(string CustID, string LocCode, string PayLinqVer, string DllVersion, string LastUpdated) {
            return base.Channel.GetUpdateInfoExtAsync(CustID, LocCode, PayLinqVer, DllVersion, LastUpdated);
        }
        
        public bool PostLocationLicense(string compNo, string LocID, string AddLic, string DelLic) {
            return base.Channel.PostLocationLicense(compNo, LocID, AddLic, DelLic);
        }
        
        public System.Threading.Tasks.Task<bool> PostLocationLicenseAsync(string compNo, string LocID, string AddLic, string DelLic) {
            return base.Channel.PostLocationLicenseAsync(compNo, LocID, AddLic, DelLic);
        }
        
        public bool PostTerminalConfiguration(string terminalConfigurationXml) {
            return base.Channel.PostTerminalConfiguration(terminalConfigurationXml);
        }
        
        public System.Threading.Tasks.Task<bool> PostTerminalConfigurationAsync(string terminalConfigurationXml) {
            return base.Channel.PostTerminalConfigurationAsync(terminalConfigurationXml);
        }
        
        public void ReportUpdateResult(string clientId, string locationId, string updatedVersion, System.DateTime updateTime, bool updateSuccessful, string logResult) {
            base.Channel.ReportUpdateResult(clientId, locationId, updatedVersion, updateTime, updateSuccessful, logResult);
        }
        
        public bool SetPendingInvoicePONumber(System.Guid guid, string poNumber) {
            return base.Channel.SetPendingInvoicePONumber(guid, poNumber);
        }
        
        public System.Threading.Tasks.Task<bool> SetPendingInvoicePONumberAsync(System.Guid guid, string poNumber) {
            return base.Channel.SetPendingInvoicePONumberAsync(guid, poNumber);
        }
        
        public string ValidateCustomer(string compNo, string compName) {
            return base.Channel.ValidateCustomer(compNo, compName);
        }
        
        public System.Threading.Tasks.Task<string> ValidateCustomerAsync(string compNo, string compName) {
            return base.Channel.ValidateCustomerAsync(compNo, compName);
        }
        
        public int[] ValidateLastConnectDate(string clientId, int installationId, bool clientHasLastConnectDate, int year, int month, int day, int hour, int minute, int second) {
            return base.Channel.ValidateLastConnectDate(clientId, installationId, clientHasLastConnectDate, year, month, day, hour, minute, second);
        }
        
        public System.Threading.Tasks.Task<int[]> ValidateLastConnectDateAsync(string clientId, int installationId, bool clientHasLastConnectDate, int year, int month, int day, int hour, int minute, int second) {
            return base.Channel.ValidateLastConnectDateAsync(clientId, installationId, clientHasLastConnectDate, year, month, day, hour, minute, second);
        }
        
        public bool SetClientInstallationLocation(string clientId, int installationId, string locationId, string installationNickname) {
            return base.Channel.SetClientInstallationLocation(clientId, installationId, locationId, installationNickname);
        }
        
        public System.Threading.Tasks.Task<bool> SetClientInstallationLocationAsync(string clientId, int installationId, string locationId, string installationNickname) {
            return base.Channel.SetClientInstallationLocationAsync(clientId, installationId, locationId, installationNickname);
        }
        
        public bool UpdateClientExpirationDate(string clientId, long expirationDate) {
            return base.Channel.UpdateClientExpirationDate(clientId, expirationDate);
        }
        
        public System.Threading.Tasks.Task<bool> UpdateClientExpirationDateAsync(string clientId, long expirationDate) {
            return base.Channel.UpdateClientExpirationDateAsync(clientId, expirationDate);
        }
        
        public bool UpdateClientNextBillingDate(string clientId, long nextBillingDate) {
            return base.Channel.UpdateClientNextBillingDate(clientId, nextBillingDate);
        }
        
        public System.Threading.Tasks.Task<bool> UpdateClientNextBillingDateAsync(string clientId, long nextBillingDate) {
            return base.Channel.UpdateClientNextBillingDateAsync(clientId, nextBillingDate);
        }
        
        public bool ValidateAdminCode(string token) {
            return base.Channel.ValidateAdminCode(token);
        }
        
        public System.Threading.Tasks.Task<bool> ValidateAdminCodeAsync(string token) {
            return base.Channel.ValidateAdminCodeAsync(token);
        }
        
        public string InstallationEODMaintenance(string clientProfile) {
            return base.Channel.InstallationEODMaintenance(clientProfile);
        }
        
        public System.Threading.Tasks.Task<string> InstallationEODMaintenanceAsync(string clientProfile) {
            return base.Channel.InstallationEODMaintenanceAsync(clientProfile);
        }
        
        public System.Collections.Generic.Dictionary<string, int> GetActiveTerminalsByClientLocationAndDate(string clientId, System.DateTime forDate) {
            return base.Channel.GetActiveTerminalsByClientLocationAndDate(clientId, forDate);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, int>> GetActiveTerminalsByClientLocationAndDateAsync(string clientId, System.DateTime forDate) {
            return base.Channel.GetActiveTerminalsByClientLocationAndDateAsync(clientId, forDate);
        }
        
        public bool UpdateSeasonalLocationExpirationDate(string clientId, string locationId, int numberOfLicenses, System.DateTime effectiveDate, System.DateTime expirationDate) {
            return base.Channel.UpdateSeasonalLocationExpirationDate(clientId, locationId, numberOfLicenses, effectiveDate, expirationDate);
        }
        
        public System.Threading.Tasks.Task<bool> UpdateSeasonalLocationExpirationDateAsync(string clientId, string locationId, int numberOfLicenses, System.DateTime effectiveDate, System.DateTime expirationDate) {
            return base.Channel.UpdateSeasonalLocationExpirationDateAsync(clientId, locationId, numberOfLicenses, effectiveDate, expirationDate);
        }
        
        public string GetInstallationRestrictions(string clientId) {
            return base.Channel.GetInstallationRestrictions(clientId);
        }
        
        public System.Threading.Tasks.Task<string> GetInstallationRestrictionsAsync(string clientId) {
            return base.Channel.GetInstallationRestrictionsAsync(clientId);
        }
        
        public bool GetInstallationIsActive(string clientId, int installationId) {
            return base.Channel.GetInstallationIsActive(clientId, installationId);
        }
        
        public System.Threading.Tasks.Task<bool> GetInstallationIsActiveAsync(string clientId, int installationId) {
            return base.Channel.GetInstallationIsActiveAsync(clientId, installationId);
        }
        
        public void PostYearToDateTransactionTotals(string clientId, string locationId, int installId, int year, long netSales) {
            base.Channel.PostYearToDateTransactionTotals(clientId, locationId, installId, year, netSales);
        }
        
        public ca.renvolia.SynoRex.RenvoliaClient GetClientByClientId(string clientId) {
            return base.Channel.GetClientByClientId(clientId);
        }
        
        public string XML_GetClientByClientId(string clientId) {
            return base.Channel.XML_GetClientByClientId(clientId);
        }
        
        public System.Threading.Tasks.Task<ca.renvolia.SynoRex.RenvoliaClient> GetClientByClientIdAsync(string clientId) {
            return base.Channel.GetClientByClientIdAsync(clientId);
        }
        
        public System.Threading.Tasks.Task<string> XML_GetClientByClientIdAsync(string clientId) {
            return base.Channel.XML_GetClientByClientIdAsync(clientId);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient> GetClientsByClientType(ca.renvolia.SynoRex.RenvoliaClient.ClientTypes clientType, bool includeLocations) {
            return base.Channel.GetClientsByClientType(clientType, includeLocations);
        }
        
        public System.Collections.Generic.List<string> XML_GetClientsByClientType(ca.renvolia.SynoRex.RenvoliaClient.ClientTypes clientType, bool includeLocations) {
            return base.Channel.XML_GetClientsByClientType(clientType, includeLocations);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient>> GetClientsByClientTypeAsync(ca.renvolia.SynoRex.RenvoliaClient.ClientTypes clientType, bool includeLocations) {
            return base.Channel.GetClientsByClientTypeAsync(clientType, includeLocations);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<string>> XML_GetClientsByClientTypeAsync(ca.renvolia.SynoRex.RenvoliaClient.ClientTypes clientType, bool includeLocations) {
            return base.Channel.XML_GetClientsByClientTypeAsync(clientType, includeLocations);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient> GetClientsExpiring(int daysPrior, int daysInAdvance) {
            return base.Channel.GetClientsExpiring(daysPrior, daysInAdvance);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient> GetClientsSeasonalExpired() {
            return base.Channel.GetClientsSeasonalExpired();
        }
        
        public System.Collections.Generic.List<string> XML_GetClientsExpiring(int daysPrior, int daysInAdvance) {
            return base.Channel.XML_GetClientsExpiring(daysPrior, daysInAdvance);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient>> GetClientsExpiringAsync(int daysPrior, int daysInAdvance) {
            return base.Channel.GetClientsExpiringAsync(daysPrior, daysInAdvance);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.RenvoliaClient>> GetClientsSeasonalExpiredAsync() {
            return base.Channel.GetClientsSeasonalExpiredAsync();
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<string>> XML_GetClientsExpiringAsync(int daysPrior, int daysInAdvance) {
            return base.Channel.XML_GetClientsExpiringAsync(daysPrior, daysInAdvance);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.Finance.Invoice> GetInvoices(ca.renvolia.SynoRex.Finance.Invoice.InvoiceStatuses status) {
            return base.Channel.GetInvoices(status);
        }
        
        public System.Collections.Generic.List<string> XML_GetInvoices(ca.renvolia.SynoRex.Finance.Invoice.InvoiceStatuses status) {
            return base.Channel.XML_GetInvoices(status);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.Finance.Invoice>> GetInvoicesAsync(ca.renvolia.SynoRex.Finance.Invoice.InvoiceStatuses status) {
            return base.Channel.GetInvoicesAsync(status);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<string>> XML_GetInvoicesAsync(ca.renvolia.SynoRex.Finance.Invoice.InvoiceStatuses status) {
            return base.Channel.XML_GetInvoicesAsync(status);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.Finance.Invoice> GetInvoicesByInvoiceNumbers(System.Collections.Generic.List<string> invoiceNumbers) {
            return base.Channel.GetInvoicesByInvoiceNumbers(invoiceNumbers);
        }
        
        public System.Collections.Generic.List<string> XML_GetInvoicesByInvoiceNumbers(System.Collections.Generic.List<string> invoiceNumbers) {
            return base.Channel.XML_GetInvoicesByInvoiceNumbers(invoiceNumbers);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.Finance.Invoice>> GetInvoicesByInvoiceNumbersAsync(System.Collections.Generic.List<string> invoiceNumbers) {
            return base.Channel.GetInvoicesByInvoiceNumbersAsync(invoiceNumbers);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<string>> XML_GetInvoicesByInvoiceNumbersAsync(System.Collections.Generic.List<string> invoiceNumbers) {
            return base.Channel.XML_GetInvoicesByInvoiceNumbersAsync(invoiceNumbers);
        }
        
        public System.Collections.Generic.List<ca.renvolia.SynoRex.Utility.EmailTemplate> GetEmailTemplates(ca.renvolia.SynoRex.Utility.EmailTemplate.Categories category) {
            return base.Channel.GetEmailTemplates(category);
        }
        
        public System.Collections.Generic.List<string> XML_GetEmailTemplates(ca.renvolia.SynoRex.Utility.EmailTemplate.Categories category) {
            return base.Channel.XML_GetEmailTemplates(category);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<ca.renvolia.SynoRex.Utility.EmailTemplate>> GetEmailTemplatesAsync(ca.renvolia.SynoRex.Utility.EmailTemplate.Categories category) {
            return base.Channel.GetEmailTemplatesAsync(category);
        }
        
        public System.Threading.Tasks.Task<System.Collections.Generic.List<string>> XML_GetEmailTemplatesAsync(ca.renvolia.SynoRex.Utility.EmailTemplate.Categories category) {
            return base.Channel.XML_GetEmailTemplatesAsync(category);
        }
        
        public ca.renvolia.SynoRex.PaymentProcessors GetPaymentProcessors() {
            return base.Channel.GetPaymentProcessors();
        }
        
        public string XML_GetPaymentProcessors() {
            return base.Channel.XML_GetPaymentProcessors();
        }
        
        public System.Threading.Tasks.Task<ca.renvolia.SynoRex.PaymentProcessors> GetPaymentProcessorsAsync() {
            return base.Channel.GetPaymentProcessorsAsync();
        }
        
        public System.Threading.Tasks.Task<string> XML_GetPaymentProcessorsAsync() {
            return base.Channel.XML_GetPaymentProcessorsAsync();
        }
        
        public ca.renvolia.SynoRex.POSProducts GetPOSProducts() {
            return base.Channel.GetPOSProducts();
        }
        
        public string XML_GetPOSProducts() {
            return base.Channel.XML_GetPOSProducts();
        }
        
        public System.Threading.Tasks.Task<ca.renvolia.SynoRex.POSProducts> GetPOSProductsAsync() {
            return base.Channel.GetPOSProductsAsync();
        }
        
        public System.Threading.Tasks.Task<string> XML_GetPOSProductsAsync() {
            return base.Channel.XML_GetPOSProductsAsync();
        }
        
        public ca.renvolia.SynoRex.PaymentTerminalTypes GetTerminalTypes() {
            return base.Channel.GetTerminalTypes();
        }
        
        public string XML_GetTerminalTypes() {
            return base.Channel.XML_GetTerminalTypes();
        }
        
        public System.Threading.Tasks.Task<ca.renvolia.SynoRex.PaymentTerminalTypes> GetTerminalTypesAsync() {
            return base.Channel.GetTerminalTypesAsync();
        }
        
        public System.Threading.Tasks.Task<string> XML_GetTerminalTypesAsync() {
            return base.Channel.XML_GetTerminalTypesAsync();
        }
        
        public bool UpdateEmailTemplate(ca.renvolia.SynoRex.Utility.EmailTemplate template) {
            return base.Channel.UpdateEmailTemplate(template);
        }
        
        public bool XML_UpdateEmailTemplate(string template) {
            return base.Channel.XML_UpdateEmailTemplate(template);
        }
        
        public System.Threading.Tasks.Task<bool> UpdateEmailTemplateAsync(ca.renvolia.SynoRex.Utility.EmailTemplate template) {
            return base.Channel.UpdateEmailTemplateAsync(template);
        }
        
        public System.Threading.Tasks.Task<bool> XML_UpdateEmailTemplateAsync(string template) {
            return base.Channel.XML_UpdateEmailTemplateAsync(template);
        }
        
        public bool CreateInvoice(ca.renvolia.SynoRex.Finance.Invoice invoice) {
            return base.Channel.CreateInvoice(invoice);
        }
        
        public bool UpdateInvoice(ca.renvolia.SynoRex.Finance.Invoice invoice) {
            return base.Channel.UpdateInvoice(invoice);
        }
        
        public bool XML_UpdateInvoice(string invoice) {
            return base.Channel.XML_UpdateInvoice(invoice);
        }
        
        public System.Threading.Tasks.Task<bool> CreateInvoiceAsync(ca.renvolia.SynoRex.Finance.Invoice invoice) {
            return base.Channel.CreateInvoiceAsync(invoice);
        }
        
        public System.Threading.Tasks.Task<bool> UpdateInvoiceAsync(ca.renvolia.SynoRex.Finance.Invoice invoice) {
            return base.Channel.UpdateInvoiceAsync(invoice);
        }
        
        public System.Threading.Tasks.Task<bool> XML_UpdateInvoiceAsync(string invoice) {
            return base.Channel.XML_UpdateInvoiceAsync(invoice);
        }
    }
}
