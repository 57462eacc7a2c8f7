' Declares the WCF service contract that a client proxy uses to call a remote card service. Its
' operations run a process, issue and redeem cards, read card data, commit or void transactions,
' and read or save email settings and templates. Every operation takes a RegID string as its first
' argument. Only signatures are here, and each call goes through a channel built for this
' contract.
Option Strict Off
Option Explicit On



''' <summary>
''' Client endpoint entries in configuration must name the contract as IRMSCard. Renaming the
''' interface in code leaves that name as it is.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IRMSCard")>  _
Public Interface IRMSCard
    
    ''' <summary>
    ''' Action and ReplyAction must match the service's SOAP actions exactly. If either changes, the
    ''' service cannot dispatch the request or the client cannot match the reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/RunProcess", ReplyAction:="http://tempuri.org/IRMSCard/RunProcessResponse")>  _
    Function RunProcess(ByVal RegID As String, ByVal Param As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/Issue", ReplyAction:="http://tempuri.org/IRMSCard/IssueResponse")>  _
    Function Issue(ByVal RegID As String, ByVal IssueParam As String) As CardIssueResponse
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/Redeem", ReplyAction:="http://tempuri.org/IRMSCard/RedeemResponse")>  _
    Function Redeem(ByVal RegID As String, ByVal RedeemParam As String) As CardRedeemResponse
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/GetCardInfo", ReplyAction:="http://tempuri.org/IRMSCard/GetCardInfoResponse")>  _
    Function GetCardInfo(ByVal RegID As String, ByVal CardID As String) As CardInfoResponse
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/CommitTrans", ReplyAction:="http://tempuri.org/IRMSCard/CommitTransResponse")>  _
    Function CommitTrans(ByVal RegID As String, ByVal TransID As String) As Integer
    
    ''' <summary>
    ''' Unlike CommitTrans, this operation also needs the card number along with the transaction ID.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/VoidTrans", ReplyAction:="http://tempuri.org/IRMSCard/VoidTransResponse")>  _
    Function VoidTrans(ByVal RegID As String, ByVal CardNo As String, ByVal TransID As String) As Integer
    
    ''' <summary>
    ''' EMailSetup is sent here and returned by GetEmailSetting, so both sides must serialize it the
    ''' same way.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/SaveEmailSetting", ReplyAction:="http://tempuri.org/IRMSCard/SaveEmailSettingResponse")>  _
    Function SaveEmailSetting(ByVal RegID As String, ByVal EmailInfo As EMailSetup) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/GetEmailSetting", ReplyAction:="http://tempuri.org/IRMSCard/GetEmailSettingResponse")>  _
    Function GetEmailSetting(ByVal RegID As String) As EMailSetup
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/GetEmailTemplateList", ReplyAction:="http://tempuri.org/IRMSCard/GetEmailTemplateListResponse")>  _
    Function GetEmailTemplateList(ByVal RegID As String, ByVal CardType As String) As String()
    
    ''' <summary>
    ''' TemplateFile is sent inline in the message, so a large template is limited by the binding's
    ''' message size quotas.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRMSCard/SaveEmailTemplate", ReplyAction:="http://tempuri.org/IRMSCard/SaveEmailTemplateResponse")>  _
    Function SaveEmailTemplate(ByVal RegID As String, ByVal CardType As String, ByVal FileName As String, ByVal TemplateFile() As Byte) As Boolean
    
End Interface
