namespace ca.renvolia.webservices.contracts 
{ 
    using System; 
    using System.IO; 
    using System.Collections.Generic; 
    using ca.renvolia.SynoRex; 
    using ca.renvolia.SynoRex.Finance ; 
    using ca.renvolia.SynoRex.Utility ; 
    using InvoiceStatuses = ca.renvolia.SynoRex.Finance.Invoice.InvoiceStatuses ; 
    using ClientTypes     = ca.renvolia.SynoRex.RenvoliaClient.ClientTypes ; 

    using System.Xml.Serialization ; 
    using System.ServiceModel ; 

           
    [System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [ServiceContract(ConfigurationName = "IPayLinq")]
    public interface IPayLinq
    {
      [OperationContract(Action = "http://tempuri.org/IPayLinq/AssignClientInvoiceEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/AssignClientInvoiceEmailTemplates")]
      bool AssignClientInvoiceEmailTemplates(string clientId, 
                                             Guid emailTemplateNewLicense, 
                                             Guid emailTemplateRenewal); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/AssignClientInvoiceEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/AssignClientInvoiceEmailTemplates")]
      System.Threading.Tasks.Task<bool> AssignClientInvoiceEmailTemplatesAsync(string clientId, 
                                                                               Guid emailTemplateNewClient, 
                                                                               Guid emailTemplateRenewal); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/AuthorizeInstallation", ReplyAction = "http://tempuri.org/IPayLinq/AuthorizeInstallation")]
      bool AuthorizeInstallation(string clientId, 
                                 int installationId, 
                                 string authorizationCode); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/AuthorizeInstallation", ReplyAction = "http://tempuri.org/IPayLinq/AuthorizeInstallation")]
      System.Threading.Tasks.Task<bool> AuthorizeInstallationAsync(string clientId, 
                                                                   int installationId, 
                                                                   string authorizationCode); 
    
    /// <summary> Checks to see if the Date on the server matches that on th install machine.
    /// 
    ///  </summary>
    /// <param name="year">is the year as a four digit number i.e. 2014</param>
    /// <param name="month">is the month expressed as 1-12</param>
    /// <param name="day">is the day expressed as 1-31</param>
    /// <param name="hour">is the hour expressed as 0-23</param>
    /// <param name="minute">is the minute expressed as 0-59</param>
    /// <param name="second">is the second expressed as 0-59</param>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ClientInstallationLastConnectDateMatch", ReplyAction = "http://tempuri.org/IPayLinq/ClientInstallationLastConnectDateMatchResponse")]
      bool ClientInstallationLastConnectDateMatch(string clientId, 
                                                  int installationId, 
                                                  int year, 
                                                  int month, 
                                                  int day, 
                                                  int hour, 
                                                  int minute, 
                                                  int second);



      [OperationContract(Action = "http://tempuri.org/IPayLinq/ClientInstallationLastConnectDateMatch", ReplyAction = "http://tempuri.org/IPayLinq/ClientInstallationLastConnectDateMatchResponse")]
      System.Threading.Tasks.Task<bool> ClientInstallationLastConnectDateMatchAsync(string clientId, 
                                                                                    int installationId, 
                                                                                    int year, 
                                                                                    int month, 
                                                                                    int day, 
                                                                                    int hour, 
                                                                                    int minute, 
                                                                                    int second);                                                                         
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/DeleteEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/DeleteEmailTemplate")]
      bool DeleteEmailTemplate(Guid guid); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/DeleteEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/DeleteEmailTemplate")]
      System.Threading.Tasks.Task<bool> DeleteEmailTemplateAsync(Guid guid); 

    /// <summary>
    /// Just a ping to see that the method can be accessed
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/IsAlive", ReplyAction = "http://tempuri.org/IPayLinq/IsAliveResponse")]
      bool IsAlive();

    /// <summary>
    /// Just a ping to see that the method can be accessed
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/IsAlive", ReplyAction = "http://tempuri.org/IPayLinq/IsAliveResponse")]
      System.Threading.Tasks.Task<bool> IsAliveAsync(); 

    /// <summary>
    /// Returns false if either the PayLinq license or the clients' license is expired
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/IsLicenseExpirationDateValid", ReplyAction = "http://tempuri.org/IPayLinq/IsLicenseExpirationDateValidResponse")]
      bool IsLicenseExpirationDateValid(string clientId);

      [OperationContract(Action = "http://tempuri.org/IPayLinq/IsLicenseExpirationDateValid", ReplyAction = "http://tempuri.org/IPayLinq/IsLicenseExpirationDateValidResponse")]
      System.Threading.Tasks.Task<bool> IsLicenseExpirationDateValidAsync(string clientId);
    

    /// <summary>
    /// Validate the seasonal licensing portion of the license
    /// </summary>
    /// <returns> a dictionary with a key LocationId + XXXX where XXXX is a one digit number and a DateTime with the 6 month expiration date</returns>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateSeasonalLicensing", ReplyAction = "http://tempuri.org/IPayLinq/ValidateSeasonalLicensing")]
      Dictionary<string,DateTime> ValidateSeasonalLicensing (string clientId);

      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateSeasonalLicensing", ReplyAction = "http://tempuri.org/IPayLinq/ValidateSeasonalLicensing")]
      System.Threading.Tasks.Task<Dictionary<string,DateTime>> ValidateSeasonalLicensingAsync (string clientId);
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientInstallationTerminalUpdates", ReplyAction = "http://tempuri.org/IPayLinq/GetClientInstallationTerminalUpdatesResponse")]
      string GetClientInstallationTerminalUpdates(string clientId, 
                                                  int installationId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientInstallationTerminalUpdates", ReplyAction = "http://tempuri.org/IPayLinq/GetClientInstallationTerminalUpdatesResponse")]
      System.Threading.Tasks.Task<string> GetClientInstallationTerminalUpdatesAsync(string clientId, 
                                                                           int installationId); 
    
    /// <param name="locationId"></param> *** if null or a emptysring the call is not location based ***
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining", ReplyAction = "http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining")]
      int GetClientLocationTerminalLicensesRemaining(string clientId, 
                                                     string locationId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining", ReplyAction = "http://tempuri.org/IPayLinq/GetClientLocationTerminalLicensesRemaining")]      
      System.Threading.Tasks.Task<int> GetClientLocationTerminalLicensesRemainingAsync(string clientId, 
                                                                              string locationId); 
    
    /// <summary>
    /// Returns the number 0 to MaxTerminals for the client making the call or -1 for an error
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetNextClientInstallationId", ReplyAction = "http://tempuri.org/IPayLinq/GetNextClientInstallationIdResponse")]      
      int GetNextClientInstallationId(string clientId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetNextClientInstallationId", ReplyAction = "http://tempuri.org/IPayLinq/GetNextClientInstallationIdResponse")]      
      System.Threading.Tasks.Task<int> GetNextClientInstallationIdAsync(string clientId); 
    
    /// <summary>
    /// Method to retrieve the name of the update package to be retrieved by the new GetUpdate
    /// method left in for backwards compatilbility   
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdateInfo", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateInfoResponse")]
      string GetUpdateInfo(string PayLinqVer, 
                           string DllVersion, 
                           string LastUpdated);
    
    /// <summary>
    /// Method to retrieve the name of the update package to be retrieved by the new GetUpdate
    /// method left in for backwards compatilbility
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdateInfo", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateInfoResponse")]
      System.Threading.Tasks.Task<string> GetUpdateInfoAsync(string PayLinqVer, 
                                                             string DllVersion, 
                                                             string LastUpdated) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPfwInstallationTemplate", ReplyAction = "http://tempuri.org/IPayLinq/GetPfwInstallationTemplate")]      
      string GetPfwInstallationTemplate(string clientID); 
    
    [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPfwInstallationTemplate", ReplyAction = "http://tempuri.org/IPayLinq/GetPfwInstallationTemplate")]      
      System.Threading.Tasks.Task<string> GetPfwInstallationTemplateAsync(string clientID); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdateInfoExt", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateInfoExtResponse")]
      string GetUpdateInfoExt(string CustID, 
                              string LocCode, 
                              string PayLinqVer, 
                              string DllVersion, 
                              string LastUpdated); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdateInfoExt", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateInfoExtResponse")]
      System.Threading.Tasks.Task<string> GetUpdateInfoExtAsync(string CustID, 
                                                       string LocCode, 
                                                       string PayLinqVer, 
                                                       string DllVersion, 
                                                       string LastUpdated); 
    

    
    /// <summary>
    ///  New method in v6 used to get the name of the archive that contains all
    ///  new or changed files for a newly released version of Renvolia. 
    ///  Backwards compatible with v5, this method also provides a workaround 
    ///  for installations to go directly from the version we are installing
    ///  the new version (v6). The new method GetSoftwareUpdatePackageNameExt
    ///  must be used to fix all non-compliant (issues / bugs) installations.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageName", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameResponse")]
      string GetSoftwareUpdatePackageName(string clientId, 
                                          string locationId, 
                                          int majorVersion, 
                                          int minorVersion, 
                                          int release, 
                                          int build, 
                                          string dllVersion, 
                                          string lastUpdated); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageName", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameResponse")]
      System.Threading.Tasks.Task<string> GetSoftwareUpdatePackageNameAsync(string clientId, 
                                                                              string locationId, 
                                                                              int majorVersion, 
                                                                              int minorVersion, 
                                                                              int renvoliaRelease, 
                                                                              int renvoliaBuild, 
                                                                              string dllVersion, 
                                                                              string lastUpdated); 


    /// <summary>
    /// Calls GetSoftwareUpdatePackageName and reports the results
    /// 
    /// Used to include a host name (@machine) so debugging can be performed for an individual 
    /// machine which needs to have the corrective update applied. 
    /// 
    /// Initial GetUpdater used if 
    ///  |MAJOR|1600|MINOR|0800|RELEASE|0750|BUILD|0034722|DLL|2005.7.1|LASTUPDATED|    
    /// is sent to PayLinq. 
    /// 
    /// Subsequent revisions change the Release / Build to isolate the point to include Updater   
    /// in the cumulative software update archive. 
    /// 
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameExt", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameExt")]
      string GetSoftwareUpdatePackageNameExt(string clientId, 
                                             string machineName, 
                                             int installationId, 
                                             string locationId, 
                                             int majorVersion, 
                                             int minorVersion, 
                                             int release, 
                                             int build, 
                                             string dllVersion, 
                                             string lastUpdated); 

    /// <summary>
    /// Calls GetSoftwareUpdatePackageName and reports the results
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameExt", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdatePackageNameExt")]
      System.Threading.Tasks.Task<string> GetSoftwareUpdatePackageNameExtAsync(string clientId, 
                                                                               string machineName, 
                                                                               int installationId, 
                                                                               string locationId, 
                                                                               int majorVersion, 
                                                                               int minorVersion, 
                                                                               int renvoliaRelease, 
                                                                               int renvoliaBuild, 
                                                                               string dllVersion, 
                                                                               string lastUpdated); 


    /// <summary>
    ///  Implemented in v5.22.0.0 (July 2018).  The purpose of this method
    ///  if to alleviate the issuse that the method we have been using to 
    ///  transfer files with packaged inside a zip file to have the 
    ///  proxy wrapper --- making it impossible to determine the header.zip itself. 
    ///  
    ///  This new method passes a stream which contains the zip file only. 
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdateArchive", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdateArchiveResponse")]
      Stream GetSoftwareUpdateArchive(string archiveName); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetSoftwareUpdateArchive", ReplyAction = "http://tempuri.org/IPayLinq/GetSoftwareUpdateArchiveResponse")]
      System.Threading.Tasks.Task<Stream> GetSoftwareUpdateArchiveAsync(string archiveName); 

    /// <summary>
    /// Used internally by PayLinq server to satisfy requests
    /// for updates from previous versions.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdate", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateResponse")]
      Stream GetUpdate(string UpdatePackage);

    /// <summary>
    /// Used internally by PayLinq server to satisfy requests
    /// for updates from previous versions.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdate", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdateResponse")]
      System.Threading.Tasks.Task<Stream> GetUpdateAsync(string UpdatePackage); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdater", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdater")]      
      Stream GetUpdater(string clientId, 
                        string locationId, 
                        int installationId, 
                        int majorVersion, 
                        int minorVersion, 
                        int release); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetUpdater", ReplyAction = "http://tempuri.org/IPayLinq/GetUpdater")]
      System.Threading.Tasks.Task<Stream> GetUpdaterAsync(string clientId, 
                                                 string locationId, 
                                                 int installationId, 
                                                 int majorVersion, 
                                                 int minorVersion, 
                                                 int release); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLicenceInfo", ReplyAction = "http://tempuri.org/IPayLinq/GetLicenceInfoResponse")]      
      Byte[] GetLicenceInfo(string compNo, 
                            string LocID, 
                            string RegID); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLicenceInfo", ReplyAction = "http://tempuri.org/IPayLinq/GetLicenceInfoResponse")]            
      System.Threading.Tasks.Task<Byte[]> GetLicenceInfoAsync(string compNo, 
                                                     string LocID, 
                                                     string RegID); 
    
    /// <returns> Client.licenseThru null if not expired </returns>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLicenseExpiration", ReplyAction = "http://tempuri.org/IPayLinq/GetLicenseExpirationResponse")]      
      Nullable<DateTime> GetLicenseExpiration(string clientId); 
    
    /// <returns> Client.licenseThru null if not expired </returns>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLicenseExpiration", ReplyAction = "http://tempuri.org/IPayLinq/GetLicenseExpirationResponse")]      
      System.Threading.Tasks.Task<Nullable<DateTime>> GetLicenseExpirationAsync(string clientId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLocationLicense", ReplyAction = "http://tempuri.org/IPayLinq/GetLocationLicenseResponse")]      
      string GetLocationLicense(string compNo, 
                                string LocID); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLocationLicense", ReplyAction = "http://tempuri.org/IPayLinq/GetLocationLicenseResponse")]            
      System.Threading.Tasks.Task<string> GetLocationLicenseAsync(string compNo, 
                                                         string LocID); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/PostLocationLicense", ReplyAction = "http://tempuri.org/IPayLinq/PostLocationLicenseResponse")]      
      bool PostLocationLicense(string compNo, 
                               string LocID, 
                               string AddLic, 
                               string DelLic); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/PostLocationLicense", ReplyAction = "http://tempuri.org/IPayLinq/PostLocationLicenseResponse")]            
      System.Threading.Tasks.Task<bool> PostLocationLicenseAsync(string compNo, 
                                                        string LocID, 
                                                        string AddLic, 
                                                        string DelLic); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/PostTerminalConfiguration", ReplyAction = "http://tempuri.org/IPayLinq/PostTerminalConfigurationResponse")]
      bool PostTerminalConfiguration(string terminalConfigurationXml); 

    [OperationContract(Action = "http://tempuri.org/IPayLinq/PostTerminalConfiguration", ReplyAction = "http://tempuri.org/IPayLinq/PostTerminalConfigurationResponse")]
    System.Threading.Tasks.Task<bool> PostTerminalConfigurationAsync(string terminalConfigurationXml); 
        
    /// <summary>
    /// Passes in a company number and name which was queried from the ERP system and receives the 
    /// data necessary to create a record
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLocation", ReplyAction = "http://tempuri.org/IPayLinq/GetLocationResponse")]      
      string GetLocation(string compNo, 
                         string compName); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetLocation", ReplyAction = "http://tempuri.org/IPayLinq/GetLocationResponse")]            
      System.Threading.Tasks.Task<string> GetLocationAsync(string compNo, 
                                                  string compName); 

    /// <summary>
    /// Retrieves the locations associated with a specific client/organization
    /// </summary>
    /// <param name="clientId">The identifier of the client/organization</param>
    /// <returns>
    /// Returns an XML object containing the locations for the client/organization.
    /// Example
    /// VENDORNO
    /// LOCATIONS
    /// L    LOCATIONID20  LOCATION DESCRIPTION 1
    /// L    LOCATIONID21  LOCATION DESCRIPTION 2
    /// L    LOCATIONID22  LOCATION DESCRIPTION 3
    /// </returns>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientLocationsXML", ReplyAction = "http://tempuri.org/IPayLinq/GetClientLocationsXMLResponse")]            
      string GetClientLocationsXML(string clientId); 
    
    [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientLocationsXML", ReplyAction = "http://tempuri.org/IPayLinq/GetClientLocationsXMLResponse")]            
      System.Threading.Tasks.Task<string> GetClientLocationsXMLAsync(string clientId); 
    

    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ReportUpdateResult", ReplyAction = "http://tempuri.org/IPayLinq/ReportUpdateResultResponse")]
            void ReportUpdateResult(string clientId, 
                                   string locationId, 
                                   string updatedVersion, 
                                   DateTime updateTime, 
                                   bool updateSuccessful, 
                                   string logResult);  
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/SetPendingInvoicePONumber", ReplyAction = "http://tempuri.org/IPayLinq/SetPendingInvoicePONumber")]      
      bool SetPendingInvoicePONumber(Guid guid, 
                                     string poNumber) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/SetPendingInvoicePONumber", ReplyAction = "http://tempuri.org/IPayLinq/SetPendingInvoicePONumber")]      
      System.Threading.Tasks.Task<bool> SetPendingInvoicePONumberAsync(Guid guid, 
                                                              string poNumber) ; 
    
    /// <summary>
    /// Validatges a company # and name against the ERP system. Returns the information necessary
    /// for a client object to be created.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateCustomer", ReplyAction = "http://tempuri.org/IPayLinq/ValidateCustomerResponse")]
      string ValidateCustomer(string compNo, 
                              string compName); 
    
    /// <summary>
    /// Validatges a company # and name against the ERP system. Returns the information necessary
    /// for a client object to be created.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateCustomer", ReplyAction = "http://tempuri.org/IPayLinq/ValidateCustomerResponse")]
      System.Threading.Tasks.Task<string> ValidateCustomerAsync(string compNo, 
                                                       string compName); 
    
    /// <param name="clientHasLastConnectDate"></param>*** true indicates the client already has a record on the shell.dll ***
    /// <returns>
    /// Integer Array of size 2 (for now. later on more data elements will probably be returned)
    /// 
    /// array[0] = 0   -is TRUE (Good). A value > 0 is FALSE and the validation should not continue 
    /// array[1] = 0   -indicates that no updates are pending
    ///          = 100 -indicates an updates are pending
    /// </returns>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateLastConnectDate", ReplyAction = "http://tempuri.org/IPayLinq/ValidateLastConnectDate")]
      int[] ValidateLastConnectDate(string clientId, 
                                    int installationId, 
                                    bool clientHasLastConnectDate, 
                                    int year, 
                                    int month, 
                                    int day, 
                                    int hour, 
                                    int minute, 
                                    int second);                                                                                            


    [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateLastConnectDate", ReplyAction = "http://tempuri.org/IPayLinq/ValidateLastConnectDate")]      
      System.Threading.Tasks.Task<int[]> ValidateLastConnectDateAsync(string clientId, 
                                                             int installationId, 
                                                             bool clientHasLastConnectDate, 
                                                             int year, 
                                                             int month, 
                                                             int day, 
                                                             int hour, 
                                                             int minute, 
                                                             int second); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/SetClientInstallationLocation", ReplyAction = "http://tempuri.org/IPayLinq/SetClientInstallationLocation")]
      bool SetClientInstallationLocation(string clientId, 
                                        int installationId, 
                                        string locationId, 
                                        string installationNickname); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/SetClientInstallationLocation", ReplyAction = "http://tempuri.org/IPayLinq/SetClientInstallationLocation")]
      System.Threading.Tasks.Task<bool> SetClientInstallationLocationAsync(string clientId, 
                                                                  int installationId, 
                                                                  string locationId, 
                                                                  string installationNickname) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateClientExpirationDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateClientExpirationDate")]
      bool UpdateClientExpirationDate(string clientId, 
                                     long expirationDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateClientExpirationDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateClientExpirationDate")]
      System.Threading.Tasks.Task<bool> UpdateClientExpirationDateAsync(string clientId, 
                                                               long expirationDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateClientNextBillingDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateClientNextBillingDate")]
      bool UpdateClientNextBillingDate(string clientId, 
                                      long nextBillingDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateClientNextBillingDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateClientNextBillingDate")]
      System.Threading.Tasks.Task<bool> UpdateClientNextBillingDateAsync(string clientId, 
                                    long nextBillingDate); 
    

      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateAdminCode", ReplyAction = "http://tempuri.org/IPayLinq/ValidateAdminCode")]      
      bool ValidateAdminCode(string authorizationCode); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/ValidateAdminCode", ReplyAction = "http://tempuri.org/IPayLinq/ValidateAdminCode")]      
      System.Threading.Tasks.Task<bool> ValidateAdminCodeAsync(string authorizationCode); 
    
    /// <summary>
    /// The client profile contains the hardware id of the machine that is being onfigured. If the 
    /// hardware id exists on the server then that record is the one that is to be reconfigured. 
    /// 
    /// Otherwise, the clients profile information is used to register a new payment terminal.
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/InstallationEODMaintenance", ReplyAction = "http://tempuri.org/IPayLinq/InstallationEODMaintenance")]
      string InstallationEODMaintenance(string clientProfile);

    [OperationContract(Action = "http://tempuri.org/IPayLinq/InstallationEODMaintenance", ReplyAction = "http://tempuri.org/IPayLinq/InstallationEODMaintenance")]
    System.Threading.Tasks.Task<string> InstallationEODMaintenanceAsync(string clientProfile);
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetActiveTerminalsByClientLocationAndDate", ReplyAction = "http://tempuri.org/IPayLinq/GetActiveTerminalsByClientLocationAndDate")]      
      Dictionary<string, int> GetActiveTerminalsByClientLocationAndDate(string clientId, 
                                                                        DateTime forDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetActiveTerminalsByClientLocationAndDate", ReplyAction = "http://tempuri.org/IPayLinq/GetActiveTerminalsByClientLocationAndDate")]      
      System.Threading.Tasks.Task<Dictionary<string, int>> GetActiveTerminalsByClientLocationAndDateAsync(string clientId, 
                                                                                 DateTime forDate); 
    

    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateSeasonalLocationExpirationDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateSeasonalLocationExpirationDate")]
      bool UpdateSeasonalLocationExpirationDate(string clientId, 
                                               string locationId, 
                                               int numberOfLicenses, 
                                               DateTime effectiveDate, 
                                               DateTime expirationDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateSeasonalLocationExpirationDate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateSeasonalLocationExpirationDate")]
      System.Threading.Tasks.Task<bool> UpdateSeasonalLocationExpirationDateAsync(string clientId, 
                                                                         string locationId, 
                                                                         int numberOfLicenses, 
                                                                         DateTime effectiveDate, 
                                                                         DateTime expirationDate); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInstallationIsActive", ReplyAction = "http://tempuri.org/IPayLinq/GetInstallationIsActive")]      
      bool GetInstallationIsActive(string clientId, 
                                  int installationId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInstallationIsActive", ReplyAction = "http://tempuri.org/IPayLinq/GetInstallationIsActive")]      
      System.Threading.Tasks.Task<bool> GetInstallationIsActiveAsync(string clientId, 
                                                          int installationId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInstallationRestrictions", ReplyAction = "http://tempuri.org/IPayLinq/GetInstallationRestrictions")]      
      string GetInstallationRestrictions(string clientId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInstallationRestrictions", ReplyAction = "http://tempuri.org/IPayLinq/GetInstallationRestrictions")]      
      System.Threading.Tasks.Task<string> GetInstallationRestrictionsAsync(string clientId); 
    


      [OperationContract(Action = "http://tempuri.org/IPayLinq/PostYearToDateTransactionTotals", ReplyAction = "http://tempuri.org/IPayLinq/PostYearToDateTransactionTotals")]      
      void PostYearToDateTransactionTotals(string clientId, 
                                          string locationId, 
                                          int installId, 
                                          int year, 
                                          long netSales); 
    

    /// <summary>
    /// v5 replacement for v4 InqPymtree.#FetchClientcmd 
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientByClientId", ReplyAction = "http://tempuri.org/IPayLinq/GetClientByClientId")]
      [Obsolete("Use XML_<method>")]
      RenvoliaClient GetClientByClientId(string clientId); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientByClientId", ReplyAction = "http://tempuri.org/IPayLinq/GetClientByClientId")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<RenvoliaClient> GetClientByClientIdAsync(string clientId); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientByClientId", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientByClientId")]  
      string XML_GetClientByClientId(string clientId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientByClientId", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientByClientId")]    
      System.Threading.Tasks.Task<string> XML_GetClientByClientIdAsync(string clientId); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsByClientType", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsByClientType")]
      [Obsolete("Use XML_<method>")]
      List<RenvoliaClient> GetClientsByClientType(ClientTypes clientType, bool includeLocations); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsByClientType", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsByClientType")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<RenvoliaClient>> GetClientsByClientTypeAsync(ClientTypes clientType, 
                                                                                      bool includeLocations); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientsByClientType", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientsByClientType")]
      List<string> XML_GetClientsByClientType(ClientTypes clientType, bool includeLocations); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientsByClientType", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientsByClientType")]
      System.Threading.Tasks.Task<List<string>> XML_GetClientsByClientTypeAsync(ClientTypes clientType, 
                                                                                bool includeLocations) ; 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsExpiring", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsExpiring")]
      [Obsolete("Use XML_<method>")]
      List<RenvoliaClient> GetClientsExpiring(int daysPrior, int daysInAdvance); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsExpiring", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsExpiring")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<RenvoliaClient>> GetClientsExpiringAsync(int daysPrior, int daysInAdvance); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsSeasonalExpired", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsSeasonalExpired")]
      [Obsolete("Use XML_<method>")]
      List<RenvoliaClient> GetClientsSeasonalExpired(); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetClientsSeasonalExpired", ReplyAction = "http://tempuri.org/IPayLinq/GetClientsSeasonalExpired")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<RenvoliaClient>> GetClientsSeasonalExpiredAsync(); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientsExpiring", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientsExpiring")]
      List<string> XML_GetClientsExpiring(int daysPrior, int daysInAdvance); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetClientsExpiring", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetClientsExpiring")]
      System.Threading.Tasks.Task<List<string>> XML_GetClientsExpiringAsync(int daysPrior, int daysInAdvance); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInvoices", ReplyAction = "http://tempuri.org/IPayLinq/GetInvoices")]
      [Obsolete("Use XML_<method>")]
      List<Invoice> GetInvoices(InvoiceStatuses status); 
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInvoices", ReplyAction = "http://tempuri.org/IPayLinq/GetInvoices")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<Invoice>> GetInvoicesAsync(InvoiceStatuses status); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetInvoices", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetInvoices")]
      List<string> XML_GetInvoices(InvoiceStatuses status);
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetInvoices", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetInvoices")]
      System.Threading.Tasks.Task<List<string>> XML_GetInvoicesAsync(InvoiceStatuses status); 
    
    /// <summary>
    /// Returns the invoices for the passed in list....
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInvoicesByInvoiceNumbers", ReplyAction = "http://tempuri.org/IPayLinq/GetInvoicesByInvoiceNumbers")]
      [Obsolete("Use XML_<method>")]
      List<Invoice> GetInvoicesByInvoiceNumbers(List<string> invoiceNumbers) ; 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetInvoicesByInvoiceNumbers", ReplyAction = "http://tempuri.org/IPayLinq/GetInvoicesByInvoiceNumbers")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<Invoice>> GetInvoicesByInvoiceNumbersAsync(List<string> invoiceNumbers) ; 
    
    /// <summary>
    /// Returns the invoices for the passed in list....
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetInvoicesByInvoiceNumbers", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetInvoicesByInvoiceNumbers")]
      List<string> XML_GetInvoicesByInvoiceNumbers(List<string> invoiceNumbers); 
    
    /// <summary>
    /// Returns the invoices for the passed in list....
    /// </summary>
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetInvoicesByInvoiceNumbers", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetInvoicesByInvoiceNumbers")]
      System.Threading.Tasks.Task<List<string>> XML_GetInvoicesByInvoiceNumbersAsync(List<string> invoiceNumbers); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/GetEmailTemplates")]
      [Obsolete("Use XML_<method>")]
      List<EmailTemplate> GetEmailTemplates(EmailTemplate.Categories category); 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/GetEmailTemplates")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<List<EmailTemplate>> GetEmailTemplatesAsync(EmailTemplate.Categories category); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetEmailTemplates")]
      List<string> XML_GetEmailTemplates(EmailTemplate.Categories category); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetEmailTemplates", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetEmailTemplates")]
      System.Threading.Tasks.Task<List<string>> XML_GetEmailTemplatesAsync(EmailTemplate.Categories category); 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPaymentProcessors", ReplyAction = "http://tempuri.org/IPayLinq/GetPaymentProcessors")]
      [Obsolete("Use XML_<method>")]
      PaymentProcessors GetPaymentProcessors() ; 


      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPaymentProcessors", ReplyAction = "http://tempuri.org/IPayLinq/GetPaymentProcessors")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<PaymentProcessors> GetPaymentProcessorsAsync() ; 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetPaymentProcessors", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetPaymentProcessors")]
      string XML_GetPaymentProcessors() ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetPaymentProcessors", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetPaymentProcessors")]
      System.Threading.Tasks.Task<string> XML_GetPaymentProcessorsAsync() ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPOSProducts", ReplyAction = "http://tempuri.org/IPayLinq/GetPOSProducts")]
      [Obsolete("Use XML_<method>")]
      POSProducts GetPOSProducts() ; 


      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetPOSProducts", ReplyAction = "http://tempuri.org/IPayLinq/GetPOSProducts")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<POSProducts> GetPOSProductsAsync() ; 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetPOSProducts", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetPOSProducts")]
      string XML_GetPOSProducts() ;
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetPOSProducts", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetPOSProducts")]
      System.Threading.Tasks.Task<string> XML_GetPOSProductsAsync() ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetTerminalTypes", ReplyAction = "http://tempuri.org/IPayLinq/GetTerminalTypes")]
      [Obsolete("Use XML_<method>")]
      PaymentTerminalTypes GetTerminalTypes() ; 


      [OperationContract(Action = "http://tempuri.org/IPayLinq/GetTerminalTypes", ReplyAction = "http://tempuri.org/IPayLinq/GetTerminalTypes")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<PaymentTerminalTypes> GetTerminalTypesAsync() ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetTerminalTypes", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetTerminalTypes")]
      string XML_GetTerminalTypes() ;
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_GetTerminalTypes", ReplyAction = "http://tempuri.org/IPayLinq/XML_GetTerminalTypes")]
      System.Threading.Tasks.Task<string> XML_GetTerminalTypesAsync() ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateEmailTemplate")]
      [Obsolete("Use XML_<method>")]
      bool UpdateEmailTemplate(EmailTemplate template) ; 

      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/UpdateEmailTemplate")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<bool> UpdateEmailTemplateAsync(EmailTemplate template) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_UpdateEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/XML_UpdateEmailTemplate")]
      bool XML_UpdateEmailTemplate(string template);
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_UpdateEmailTemplate", ReplyAction = "http://tempuri.org/IPayLinq/XML_UpdateEmailTemplate")]
      System.Threading.Tasks.Task<bool> XML_UpdateEmailTemplateAsync(string template) ; 
    
   

      [OperationContract(Action = "http://tempuri.org/IPayLinq/CreateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/CreateInvoice")]
      [Obsolete("Use XML_<method>")]
      bool CreateInvoice(Invoice invoice) ; 
     
  
      [OperationContract(Action = "http://tempuri.org/IPayLinq/CreateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/CreateInvoice")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<bool> CreateInvoiceAsync(Invoice invoice) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/UpdateInvoice")]
      [Obsolete("Use XML_<method>")]
      bool UpdateInvoice(Invoice invoice) ; 
       

      [OperationContract(Action = "http://tempuri.org/IPayLinq/UpdateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/UpdateInvoice")]
      [Obsolete("Use XML_<method>")]
      System.Threading.Tasks.Task<bool> UpdateInvoiceAsync(Invoice invoice) ; 
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_UpdateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/XML_UpdateInvoice")]

      bool XML_UpdateInvoice(string invoice);
    
      [OperationContract(Action = "http://tempuri.org/IPayLinq/XML_UpdateInvoice", ReplyAction = "http://tempuri.org/IPayLinq/XML_UpdateInvoice")]
      System.Threading.Tasks.Task<bool> XML_UpdateInvoiceAsync(string invoice) ; 

    }  



}
