' Declares the COM-visible contract for a payment component that a register drives by setting
' connection options, calling one transaction method, then reading the outcome back through
' read-only properties. Write-only properties are the only way this interface lets callers pass
' connection settings, and read-only ones the only way it returns results. Each operation is a
' Sub, so callers get nothing back from the call itself and must read those properties afterwards.
Imports System.Runtime.InteropServices
''' <summary>
''' Binding through IDispatch only means COM clients call members late, by name, rather than through
''' an early-bound vtable layout.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IIxtaLinInterface
    ''' <summary>
    ''' These four settings can be assigned but never read back through this interface, so a caller
    ''' must keep its own copy to show or check them.
    ''' </summary>
    WriteOnly Property ServerIP() As String
    WriteOnly Property ServerPort() As Integer
    WriteOnly Property ServerClientID() As String
    WriteOnly Property ShowKeyboard() As Boolean
    ''' <summary>
    ''' Every result is a String, or Boolean for TransactionCancel, so amounts such as
    ''' ProcessedAmount, TipAmt or SurCharge must be parsed by the caller before any arithmetic.
    ''' </summary>
    ReadOnly Property PAYLinqTransId() As String
    ReadOnly Property ProcessedAmount() As String
    ReadOnly Property TransRespCode() As String
    ReadOnly Property TransRespMsg() As String
    ReadOnly Property ProviderTransId() As String
    ReadOnly Property CardTypeUsed() As String
    ReadOnly Property CardNo() As String
    ReadOnly Property CardBalance() As String
    ReadOnly Property CardExpDate() As String
    ReadOnly Property MerchantReceipt() As String
    ReadOnly Property CustomerReceipt() As String
    ReadOnly Property TransactionCancel() As Boolean
    ReadOnly Property CardCode() As String
    ReadOnly Property InvoiceNumber() As String
    ReadOnly Property TipAmt() As String
    ReadOnly Property Signature() As String
    ReadOnly Property MimeType() As String
    ''' <summary>
    ''' This is the only result typed as an object rather than a string, so COM clients receive an
    ''' object reference here, not text.
    ''' </summary>
    ReadOnly Property SigImage() As System.Drawing.Image
    ReadOnly Property EmvName() As String
    ReadOnly Property EMVAid() As String
    ReadOnly Property EMVTvr() As String
    ReadOnly Property EMVTsi() As String
    ReadOnly Property Trace() As String
    ReadOnly Property Token() As String
    ReadOnly Property TokenExp() As String
    ReadOnly Property ReqTransID() As String
    ReadOnly Property CheckNumber() As String
    ReadOnly Property MEndorse() As String
    ReadOnly Property CEndorse() As String
    ReadOnly Property Header() As String
    ReadOnly Property Footer() As String
    ReadOnly Property Account() As String
    ReadOnly Property CustLang() As String
    ReadOnly Property TransactionCode() As String
    ReadOnly Property SignatureReq() As String
    ReadOnly Property CvmResult() As String
    ReadOnly Property CustomerReference() As String
    ReadOnly Property DebitRRN() As String
    ReadOnly Property SurCharge() As String
    Sub CommitTrans(ByVal PAYLinqTransID As String)
    ''' <summary>
    ''' NewPOSTransID is Integer only, so a register using the String overloads below has no
    ''' matching way to pass a string POS id here.
    ''' </summary>
    Sub UpdatePOSTrans(ByVal PAYLinqTransID As String, ByVal NewPOSTransID As Integer)
    ''' <summary>
    ''' Amount is a whole Integer value, unlike the String amounts read back in the results.
    ''' </summary>
    Overloads Sub CRDBPurchase(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer)
    ''' <summary>
    ''' COM export renames overloads, so late-bound clients reach this String POSTransID version
    ''' under a decorated name such as CRDBPurchase_2, not CRDBPurchase.
    ''' </summary>
    Overloads Sub CRDBPurchase(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal Amount As Integer)
    Overloads Sub CRDBRefund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer)
    Overloads Sub CRDBRefund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal Amount As Integer)
    Overloads Sub CRDBVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer)
    Overloads Sub CRDBVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As String, ByVal PAYLinqTransID As String, ByVal Amount As Integer)
    Sub CRDBCloseCurrentBatch(ByVal AllTerminal As Boolean)
    Sub CRDBAutoCloseCurrentBatch(ByVal AllTerminal As Boolean)
    ''' <summary>
    ''' Trailing Optional parameters can be left out by COM callers, defaulting to empty Provider
    ''' and CardID strings and False flags.
    ''' </summary>
    Sub GiftCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal isQueued As Boolean = False, Optional ByVal isRefund As Boolean = False)
    ''' <summary>
    ''' AllowPartialApproval is the only Boolean option here that defaults to True, so omitting it
    ''' turns the option on rather than off.
    ''' </summary>
    Sub GiftCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal isQueued As Boolean = False, Optional ByVal AllowPartialApproval As Boolean = True)
    ''' <summary>
    ''' Unlike CRDBVoid, the gift and loyalty voids have only the Integer POSTransID form.
    ''' </summary>
    Sub GiftCardVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer)
    Sub GiftCardInquiry(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    Sub GiftCardBalance(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    Sub LoyaltyCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    Sub LoyaltyCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    Sub LoyaltyTransVoid(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal PAYLinqTransID As String, ByVal Amount As Integer)
    Sub LoyaltyCardInquiry(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    Sub LoyaltyCardBalance(Optional ByVal Provider As String = "", Optional ByVal CardID As String = "")
    ''' <summary>
    ''' The VIP methods add an amountLabel option, empty by default, that the gift and loyalty
    ''' methods lack.
    ''' </summary>
    Sub VIPCardFund(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal amountLabel As String = "")
    Sub VIPCardRedeem(ByVal Cashier As String, ByVal LocationCode As String, ByVal RegisterCode As String, ByVal POSTransID As Integer, ByVal Amount As Integer, Optional ByVal Provider As String = "", Optional ByVal CardID As String = "", Optional ByVal amountLabel As String = "")
    Sub Initialize()
    'Tablesales
    Sub TablePurchase(ByVal Cashier As String, ByVal Table As String, ByVal Receipt As Integer, ByVal Balance As Integer)
    ''' <summary>
    ''' Takes only the cashier, with no location, register, transaction or amount arguments.
    ''' </summary>
    Sub TableTerminal(ByVal Cashier As String)
End Interface
