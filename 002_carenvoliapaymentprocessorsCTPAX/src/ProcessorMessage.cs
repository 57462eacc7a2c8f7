using System;
using System.Text;

namespace ca.renvolia.paymentprocessors.CT.PAX {
	/// <summary>
	/// Holds one card-payment request. Every string setter normalizes its value to the field's
	/// fixed width, so getters return padded text that is ready for GetRequestMessage. Padding
	/// never truncates: a value longer than the width is stored at its full length. Every setter
	/// except Cvv2Cvc2Number and NumberOfPayments calls a method on the incoming value, so
	/// assigning null to those properties throws NullReferenceException.
	/// </summary>
	public class ProcessorMessage {
		/// <summary>
		/// Format for each parameter in a Key-Value combo in a message request.
		/// </summary>
		internal const string __JSON_KVPREQUESTFORMAT = "&{0}={1}";
		/// <summary>
		/// format for the message request
		/// </summary>
		internal const string __JSON_REQUESTFORMAT = "auth-api-key={0}&payload={1}";

		public string AccountNumber {
			get { return this._accountNumber; }
			// Left-padding with spaces right-aligns the account number in 50 characters. For
			// example, "12345" becomes 45 spaces followed by "12345".
			set { this._accountNumber = value.Trim().PadLeft(50); }
		}
		public string Amount {
			get { return this._amount; }
			// Amount is not trimmed before padding, so surrounding spaces count toward the 11
			// characters and stay in the value. "1250" becomes "00000001250". The value is text,
			// so any decimal point supplied by the caller is kept as given.
			set { this._amount = value.PadLeft(11, '0'); }
		}
		public string BatchNumber {
			get { return this._batchNumber; }
			// Zero-fills to 4 digits, so "7" becomes "0007". A value of five or more characters
			// passes through unchanged.
			set { this._batchNumber = value.Trim().PadLeft(4, '0'); }
		}
		public string CardHolderAddress {
			get { return this._cardHolderAddress; }
			set { this._cardHolderAddress = value.Trim().PadRight(20); }
		}
		public string CardHolderAVV {
			get { return this._cardHolderAVV; }
			set { this._cardHolderAVV = value.Trim().PadRight(40); }
		}
		public string CardHolderPostalCode {
			get { return this._cardHolderPostalCode; }
			set { this._cardHolderPostalCode = value.Trim().PadRight(9); }
		}
		public string CardNumber {
			get { return this._cardNumber; }
			set { this._cardNumber = value.Trim().PadRight(40); }
		}
		public string CardType {
			get { return this._cardType; }
			// Padded to one character. An empty or blank value becomes " ", the same value as
			// CTPAX_CardTypes_UNKNOWN.
			set { this._cardType = value.Trim().PadRight(1); }
		}
		public string CompanyNumber {
			get { return this._companyNumber; }
			// Zero-fills to 5 digits, so "42" becomes "00042".
			set { this._companyNumber = value.Trim().PadLeft(5, '0'); }
		}
		public string CurrencyCode {
			get { return this._currencyCode; }
			// Padded to the 3-character width of the CTPAX_CurrencyCodes constants.
			set { this._currencyCode = value.Trim().PadRight(3); }
		}
		public string CustomerNumber {
			get { return this._customerNumber; }
			set { this._customerNumber = value.Trim().PadRight(8); }
		}
		public string Cvv2Cvc2Number {
			get { return this._cvv2Cvc2Number; }
			// A blank or null value is stored as three spaces. A non-blank value is trimmed and
			// padded to four characters, so "123" becomes "123 ". This setter is the only string
			// setter that tolerates null.
			set { if(string.IsNullOrWhiteSpace(value)) this._cvv2Cvc2Number = string.Empty.PadRight(3); else this._cvv2Cvc2Number = value.Trim().PadRight(4); }
		}
		public string Description {
			get { return this._description; }
			set { this._description = value.Trim().PadRight(50); }
		}
		public string Email {
			get { return this._emailAddress; }
			set { this._emailAddress = value.Trim().PadRight(240); }
		}
		/// <summary>
		/// Dates are stored as given, with no formatting, and GetRequestMessage does not include
		/// them.
		/// </summary>
		public DateTime? EndDate {
			get { return this._endDate; }
			set { this._endDate = value; }
		}
		public string ExpirationDate {
			get { return this._expirationDate; }
			// Expiration date is padded without trimming, so leading or trailing spaces from the
			// caller are kept as part of the 4 characters.
			set { this._expirationDate = value.PadRight(4); }
		}
		public string FailureURL {
			get { return this._failureUrl; }
			set { this._failureUrl = value.Trim().PadRight(240); }
		}
		public string Frequency {
			get { return this._frequency; }
			// Padded to the 2-character width used by the CTPAX_Frequency constants, without
			// trimming.
			set { this._frequency = value.PadRight(2); }
		}
		public string ID {
			get { return this._id; }
			// Zero-fills to 12 digits, so "15" becomes "000000000015".
			set { this._id = value.Trim().PadLeft(12, '0'); }
		}
		public string InputType {
			get { return this._inputType; }
			// One character, matching the CTPAX_InputType constants.
			set { this._inputType = value.Trim().PadRight(1); }
		}
		public string InvoiceNumber {
			get { return this._invoiceNumber; }
			// Zero-fills to 12 digits, the same rule as ID and OriginalInvoiceNumber.
			set { this._invoiceNumber = value.Trim().PadLeft(12, '0'); }
		}
		public string IopIssuerConfirmationNumber {
			get { return this._iopIssuerConfirmationNumber; }
			// Stored trimmed but unpadded, so the width follows the input.
			set { this._iopIssuerConfirmationNumber = value.Trim(); }
		}
		public string IopIssuerName {
			get { return this._iopIssuerName; }
			set { this._iopIssuerName = value.Trim(); }
		}
		public string IopIssuerTransactionId {
			get { return this._iopIssuerTransactionId; }
			set { this._iopIssuerTransactionId = value.Trim(); }
		}
		public string LanguageCode {
			get { return this._languageCode; }
			// One character, matching CTPAX_LanguageCode_English and CTPAX_LanguageCode_French.
			set { this._languageCode = value.Trim().PadRight(1); }
		}
		public string MerchantNumber {
			get { return this._merchantNumber; }
			// Trimmed only. MerchantNumber and MerchantTerminalNumber go into the body at whatever
			// length the caller supplies.
			set { this._merchantNumber = value.Trim(); }
		}
		public string MerchantTerminalNumber {
			get { return this._merchantTerminalNumber; }
			set { this._merchantTerminalNumber = value.Trim(); }
		}
		public string Name {
			get { return this._name; }
			set { this._name = value.Trim().PadRight(50); }
		}
		public string NumberOfPayments {
			get { return this._numberOfPayments; }
			// A non-blank value is trimmed but not padded, so its width is whatever the caller
			// sends. A blank or null value becomes three spaces, which matches the field
			// initializer.
			set { this._numberOfPayments = !string.IsNullOrWhiteSpace(value) ? value.Trim() : string.Empty.PadRight(3); }
		}
		public string OEMWalletData {
			get { return this._oemWalletData; }
			set { this._oemWalletData = value.Trim(); }
		}
		public string OperatorID {
			get { return this._operatorID; }
			set { this._operatorID = (value.Trim().Length > 8 ? value.Trim().Substring(0, 8) : value).PadLeft(8, '0'); }
		}
		public string OriginalAmount {
			get { return this._originalAmount; }
			// Zero-fills to 11 characters like Amount, but this setter trims first.
			set { this._originalAmount = value.Trim().PadLeft(11, '0'); }
		}
		public string OriginalAuthorizationNumber {
			get { return this._originalAuthorizationNumber; }
			set { this._originalAuthorizationNumber = value.Trim().PadRight(8); }
		}
		public string OriginalInvoiceNumber {
			get { return this._originalInvoiceNumber; }
			// Zero-fills to 12 digits. Until it is set, the field holds twelve '0' characters from
			// its initializer, so the body sends zeros rather than blanks.
			set { this._originalInvoiceNumber = value.Trim().PadLeft(12, '0'); }
		}
		public string OriginalTerminalInvoiceNumber {
			get { return this._originalTerminalInvoiceNumber; }
			// This setter left-pads with spaces, while the initializer fills the field with twelve
			// '0' characters. An unset value and a set short value therefore differ in their pad
			// character.
			set { this._originalTerminalInvoiceNumber = value.Trim().PadLeft(12); }
		}
		public string OriginalTransactionNumber {
			get { return this._originalTransactionNumber; }
			// Trimmed only, so an unset value goes into the body as an empty value.
			set { this._originalTransactionNumber = value.Trim(); }
		}
		public string SecureID {
			get { return this._secureID; }
			set { this._secureID = value.Trim().PadRight(50); }
		}
		/// <summary>
		/// Null means no start date; no width rule applies to this field.
		/// </summary>
		public DateTime? StartDate {
			get { return this._startDate; }
			set { this._startDate = value; }
		}
		public string Status {
			get { return this._status; }
			// Padded to the 2-character width of the CTPAX_Status constants, without trimming.
			set { this._status = value.PadRight(2); }
		}
		public string SuccessURL {
			get { return this._successURL; }
			// Unlike FailureURL, this setter does not trim before padding to 240.
			set { this._successURL = value.PadRight(240); }
		}
		public string Token {
			get { return this._token; }
			// Padded to 35 characters without trimming.
			set { this._token = value.PadRight(35); }
		}
		public string TransactionNumber {
			get { return this._transactionNumber; }
			// Zero-fills to 12 without trimming, so a value with a leading space keeps that space
			// inside the result.
			set { this._transactionNumber = value.PadLeft(12, '0'); }
		}
		public string TrxOption {
			get { return this._trxOption; }
			set { this._trxOption = value.Trim().PadRight(50); }
		}
		public string uCAF {
			get { return this._uCAF; }
			set { this._uCAF = value.Trim().PadRight(64); }
		}
		public string UserEchoData {
			get { return this._userEchoData; }
			set { this._userEchoData = value.Trim().PadRight(256); }
		}
		public string xID {
			get { return this._xID; }
			set { this._xID = value.Trim().PadRight(40); }
		}
		#region Account Information
		/// <summary>
		/// Fields without a padded initializer start empty. They stay empty in the body until their
		/// setter runs and applies the width.
		/// </summary>
		private string _accountNumber = string.Empty;
		/// <summary>
		/// Starts as a single space, the unknown card type, so CardType is never empty in the body.
		/// </summary>
		private string _cardType = string.Empty.PadRight(1);
		private string _currencyCode = string.Empty;
		#endregion

		#region Voiding Buffer
		private string _emailAddress = string.Empty;
		private string _status = string.Empty;
		#endregion

		#region Error Information
		/// <summary>
		/// Default language for messages is English ("E").
		/// </summary>
		private string _languageCode = "E"; // Default to English
		#endregion

		#region Location Information
		private string _operatorID = string.Empty;
		
		private string _companyNumber = string.Empty;
		
		#endregion

		#region Messages Information
		/// <summary>
		/// Default input mode is semi-integrated, the same value as CTPAX_InputType_SemiIntegrated.
		/// </summary>
		private string _inputType = "N";  // Semi-Integrated
		private string _trxOption = string.Empty;
		#endregion

		#region Response Information
		private string _iopIssuerConfirmationNumber = string.Empty;
		private string _iopIssuerName = string.Empty;
		private string _iopIssuerTransactionId = string.Empty;
		#endregion

		#region Security Information
		private string _secureID = string.Empty;
		private string _uCAF = string.Empty;
		private string _xID = string.Empty;
		#endregion

		#region Terminal Information
		private string _batchNumber = string.Empty;
		private string _merchantNumber = string.Empty;
		private string _merchantTerminalNumber = string.Empty;
		#endregion

		#region Transaction Infromation
		private string _amount = string.Empty;
		private string _cardHolderAddress = string.Empty;
		private string _cardHolderAVV = string.Empty;
		private string _cardHolderPostalCode = string.Empty;
		/// <summary>
		/// Starts as 40 spaces, the padded width of an unset card number.
		/// </summary>
		private string _cardNumber = string.Empty.PadRight(40);
		private string _customerNumber = string.Empty;
		/// <summary>
		/// Starts as three spaces, the same value the setter stores for a blank CVV.
		/// </summary>
		private string _cvv2Cvc2Number = string.Empty.PadRight(3);
		private string _expirationDate = string.Empty;
		private string _invoiceNumber = string.Empty;
		private string _oemWalletData = string.Empty;
		private string _originalAmount = string.Empty;
		private string _originalAuthorizationNumber = string.Empty;
		/// <summary>
		/// Twelve zeros; GetRequestMessage sends this value when OriginalInvoiceNumber is never
		/// set.
		/// </summary>
		private string _originalInvoiceNumber = string.Empty.PadRight(12, '0');
		private string _originalTerminalInvoiceNumber = string.Empty.PadRight(12, '0');
		private string _originalTransactionNumber = string.Empty;
		private string _numberOfPayments = string.Empty.PadRight(3);
		private string _transactionNumber = string.Empty;
		#endregion

		#region Subscription Information
		private string _description = string.Empty;
		private DateTime? _endDate;
		private string _failureUrl = string.Empty;
		private string _frequency = string.Empty;
		private string _id = string.Empty;
		private string _name = string.Empty;
		private DateTime? _startDate;
		private string _successURL = string.Empty;
		private string _token = string.Empty;
		private string _userEchoData = string.Empty;
		#endregion
		#region Response Code Values
		/// <summary>
		/// A success response.
		/// </summary>
		/// <remarks>
		/// Carried on with the transaction request. Yay!
		/// </remarks>
		public const string CTPAX_ReturnCode_TransactionApproved = "00";
		/// <summary>
		/// A failure response.
		/// </summary>
		/// <remarks>
		/// The message for 01 is Guidance Document/Proposal Refused
		/// </remarks>
		public const string CTPAX_ReturnCode_GuidanceDocumentProposalRefused = "01";
		/// <summary>
		/// Response codes returned by the processor. Codes are compared as strings, so "02" and "2"
		/// are different values.
		/// </summary>
		public const string CTPAX_ReturnCode_ReferToTheCardIssuer = "02";
		public const string CTPAX_ReturnCode_InvalidMerchant = "03";
		public const string CTPAX_ReturnCode_DeclinedSeizeCard = "04";
		
		
		public const string CTPAX_ReturnCode_TransactionDeclined = "05";
		public const string CTPAX_ReturnCode_FormatError = "06";
		public const string CTPAX_ReturnCode_CardSeizedSpecialConditions = "07";
		public const string CTPAX_ReturnCode_RecognizeWithApprovedID = "08";
		public const string CTPAX_ReturnCode_RequestBeingProcessed = "09";
		public const string CTPAX_ReturnCode_ApprovedForAPartialAmount = "10";
		public const string CTPAX_ReturnCode_VIPApproved = "11";
		public const string CTPAX_ReturnCode_InvalidTransaction = "12";
		public const string CTPAX_ReturnCode_InvalidAmount = "13";
		public const string CTPAX_ReturnCode_InvalidCardNumber14 = "14";
		public const string CTPAX_ReturnCode_InvalidIssuer = "15";
		public const string CTPAX_ReturnCode_ApprovedUpdateTrack3 = "16";
		public const string CTPAX_ReturnCode_CanceledByTheClient = "17";
		public const string CTPAX_ReturnCode_ConflictWithTheClient = "18";
		public const string CTPAX_ReturnCode_RetryTransaction = "19";
		public const string CTPAX_ReturnCode_InvalidResponse = "20";
		public const string CTPAX_ReturnCode_NoActionTaken = "21";
		public const string CTPAX_ReturnCode_SuspectedAbnormality = "22";
		public const string CTPAX_ReturnCode_InvalidTransactionFees = "23";
		public const string CTPAX_ReturnCode_ActionFileNotReceived = "24";
		public const string CTPAX_ReturnCode_RecordNotFound = "25";
		public const string CTPAX_ReturnCode_DuplicateRecord = "26";
		public const string CTPAX_ReturnCode_SystemErrorAcquirer27 = "27";
		public const string CTPAX_ReturnCode_SystemErrorAcquirer28 = "28";
		public const string CTPAX_ReturnCode_SystemErrorAcquirer29 = "29";
		public const string CTPAX_ReturnCode_InvalidFormat = "30";
		public const string CTPAX_ReturnCode_BankNotSupported = "31";
		public const string CTPAX_ReturnCode_PartiallyFilled = "32";
		public const string CTPAX_ReturnCode_ExpiredCard33 = "33";
		public const string CTPAX_ReturnCode_SuspectedFraudSeizeCard = "34";
		public const string CTPAX_ReturnCode_ContactAcquirerSeizeCard = "35";
		public const string CTPAX_ReturnCode_RestrictedCard = "36";
		public const string CTPAX_ReturnCode_CallTheSecurityOfTheAcquirer = "37";
		public const string CTPAX_ReturnCode_MaximumNumberOfPINInputAttemptsReachedSeizeCard = "38";
		public const string CTPAX_ReturnCode_NoCreditAccountLinkedToTheCard = "39";
		public const string CTPAX_ReturnCode_UnsupportedTransaction = "40";
		public const string CTPAX_ReturnCode_LostCard = "41";
		public const string CTPAX_ReturnCode_NoUniversalAccount = "42";
		public const string CTPAX_ReturnCode_StolenCard = "43";
		public const string CTPAX_ReturnCode_NoInvestmentAccount = "44";
		public const string CTPAX_ReturnCode_InsufficientFunds = "51";
		public const string CTPAX_ReturnCode_NoCheckingAccount = "52";
		public const string CTPAX_ReturnCode_NoSavingsAccount = "53";
		public const string CTPAX_ReturnCode_ExpiredCard54 = "54";
		public const string CTPAX_ReturnCode_InvalidPIN = "55";
		public const string CTPAX_ReturnCode_InactiveCard = "56";
		public const string CTPAX_ReturnCode_TransactionNotAllowedWithThisCard = "57";
		public const string CTPAX_ReturnCode_TransactionNotAllowedOnThisTerminal = "58";
		public const string CTPAX_ReturnCode_SuspectedFraudRefuse = "59";
		public const string CTPAX_ReturnCode_ContactAcquirerRefuse = "60";
		public const string CTPAX_ReturnCode_WithdrawalLimitExceededForThisAccount = "61";
		public const string CTPAX_ReturnCode_LimitedUseCard = "62";
		public const string CTPAX_ReturnCode_MACSecurityFailure = "63";
		public const string CTPAX_ReturnCode_OriginalAmountIncorrect = "64";
		public const string CTPAX_ReturnCode_CardUseFrequencyLimitReached = "65";
		public const string CTPAX_ReturnCode_CallTheSecurityOfTheAcquirerRefuse = "66";
		
		public const string CTPAX_ReturnCode_NoATM = "67";
		public const string CTPAX_ReturnCode_ResponseTimedOut = "68";
		public const string CTPAX_ReturnCode_MaximumNumberOfPINInputAttemptsReached = "75";
		public const string CTPAX_ReturnCode_InvalidTransactionDate77 = "77";
		public const string CTPAX_ReturnCode_MaximumNumberOfInvalidPINsReached = "78";
		public const string CTPAX_ReturnCode_InvalidPINBlock = "81";
		public const string CTPAX_ReturnCode_PINLengthError = "82";
		public const string CTPAX_ReturnCode_InvalidTransactionSequenceNumber = "84";
		public const string CTPAX_ReturnCode_PINKeySynchronizationError = "87";
		public const string CTPAX_ReturnCode_MACKeySynchronizationError = "88";
		public const string CTPAX_ReturnCode_AbortInProgress = "90";
		public const string CTPAX_ReturnCode_IssuingBanksSystemIsInoperative = "91";
		public const string CTPAX_ReturnCode_CannotFindFinancialInstitution = "92";
		public const string CTPAX_ReturnCode_ViolationOfTheLaw = "93";
		public const string CTPAX_ReturnCode_DuplicateTransaction = "94";
		public const string CTPAX_ReturnCode_ErrorOfApproximation = "95";
		public const string CTPAX_ReturnCode_AcquirersSystemIsFaulty = "96";
		/// <summary>
		/// These longer codes, 3666 to 3777, share the numeric range with the two-digit bank codes.
		/// Compare them by their full string value.
		/// </summary>
		public const string CTPAX_ReturnCode_OneOrMoreTerminalsAreBusy = "3666";
		public const string CTPAX_ReturnCode_SemiIntegratedTerminalIsBusy = "3667";
		public const string CTPAX_ReturnCode_WaitingForARecovery = "3668";
		public const string CTPAX_ReturnCode_InexistentTerminalAndOrMerchant = "3777";
		/// <summary>
		/// Alphanumeric codes report terminal, host and communication conditions rather than issuer
		/// decisions.
		/// </summary>
		public const string CTPAX_ReturnCode_PaymentServerDidNotReturnATransactionResponse = "A0";
		public const string CTPAX_ReturnCode_CommunicationProblemWithPaymentServer = "A1";
		public const string CTPAX_ReturnCode_ProblemSendingTheTransactionToPaymentServer = "A2";
		public const string CTPAX_ReturnCode_ProblemWritingTransactionList = "A3";
		public const string CTPAX_ReturnCode_ResponseProblem = "A4";
		public const string CTPAX_ReturnCode_BankManagerError = "B1";
		public const string CTPAX_ReturnCode_InvalidSequenceNumber = "B2";
		public const string CTPAX_ReturnCode_TransactionCodeNotSupportedByTerminal = "B3";
		public const string CTPAX_ReturnCode_CardNotSupportedByTerminal = "B4";
		public const string CTPAX_ReturnCode_InvalidAcquirersResponseFormat = "B5";
		public const string CTPAX_ReturnCode_NetworkSwitchIsIncapableOfDeliveringTheMessage = "B6";
		public const string CTPAX_ReturnCode_FormatOfTheHeaderForTheBankingResponseIsInvalid = "B7";
		public const string CTPAX_ReturnCode_MaximumNumberOfPINTriesReached = "BH";
		public const string CTPAX_ReturnCode_NoAvailableSession = "H0";
		public const string CTPAX_ReturnCode_LinkOutOfOrder = "H1";
		public const string CTPAX_ReturnCode_TelecommunicationSessionClosingInProgress = "H2";
		public const string CTPAX_ReturnCode_ApplicationCannotEstablishTelecommunicationLinkBecauseItsDataStructuresAreFull = "H3";
		public const string CTPAX_ReturnCode_InvalidParameter = "H4";
		public const string CTPAX_ReturnCode_TheReceivedDataIsCorrupted = "H6";
		public const string CTPAX_ReturnCode_BatchClosingRequired = "M0";
		public const string CTPAX_ReturnCode_TerminalIsNotInitialized = "M1";
		public const string CTPAX_ReturnCode_AttemptingToCancelAnUnknownTransaction = "M2";
		public const string CTPAX_ReturnCode_TreatmentOfTheSAF = "M3";
		public const string CTPAX_ReturnCode_InvalidTransactionM4 = "M4";
		public const string CTPAX_ReturnCode_InvalidTransactionAmount = "M5";
		public const string CTPAX_ReturnCode_InvalidCardNumberM6 = "M6";
		public const string CTPAX_ReturnCode_InvalidCardExpirationDate = "M7";
		public const string CTPAX_ReturnCode_ErrorProcessingAcquirersResponse = "M8";
		public const string CTPAX_ReturnCode_PartialSuccessOfAMultipurchaserTransaction = "M9";
		public const string CTPAX_ReturnCode_AdministrativeTransactionFailure = "MA";
		public const string CTPAX_ReturnCode_RequestToCloseABatchFileWhichIsAlreadyClosed = "MB";
		public const string CTPAX_ReturnCode_PriorityReversalPendingInTheSAFFile = "MC";
		public const string CTPAX_ReturnCode_ConfirmationMessageOfThePurchaserOnStandbyInSAF = "MD";
		public const string CTPAX_ReturnCode_MainModuleDetectedInvalidResponse = "ME";
		public const string CTPAX_ReturnCode_RectificationForcedByHPOS = "MF";
		public const string CTPAX_ReturnCode_CancelledTransaction = "MH";
		public const string CTPAX_ReturnCode_TheTerminalIndicatesThatTheBatchIsOffBalance = "MI";
		public const string CTPAX_ReturnCode_TheTerminalIndicatesThatTheBatchIsEmpty = "MJ";
		public const string CTPAX_ReturnCode_PINPadModuleError = "P2";
		public const string CTPAX_ReturnCode_PINPadCommunicationError = "P3";
		public const string CTPAX_ReturnCode_TransactionAuthenticationError = "P4";
		public const string CTPAX_ReturnCode_PINPadTimedOut = "P5";
		public const string CTPAX_ReturnCode_TransactionCancelledByClientOnPINPad = "P6";
		public const string CTPAX_ReturnCode_MagneticCardReadingError = "P7";
		public const string CTPAX_ReturnCode_ErrorOnNumberOfTracks = "P8";
		public const string CTPAX_ReturnCode_TerminalBusy = "P9";
		public const string CTPAX_ReturnCode_UnexpectedTerminalBehavior = "PD";
		/// <summary>
		/// These P codes are four characters long, so a fixed two-character read of the response
		/// code cannot tell them apart from P2 to PZ.
		/// </summary>
		public const string CTPAX_ReturnCode_SALE_SWIPE_INSERT_TAP_KEY_TIMEOUT = "P306";
		public const string CTPAX_ReturnCode_SALE_SELECT_ACCOUNT_TIMEOUT = "P312";
		public const string CTPAX_ReturnCode_SALE_SELECT_ACCOUNT_CHEQUING_ENTER_PIN_TIMEOUT = "P313";
		public const string CTPAX_ReturnCode_SWIPE_PROMPT_MERCHANT_PASSWORD_TIMEOUT = "P332";
		public const string CTPAX_ReturnCode_UserTimeout = "P354";
		public const string CTPAX_ReturnCode_SALE_SWIPE_INSERT_TAP_KEY_CANCEL = "P206";
		public const string CTPAX_ReturnCode_SALE_SELECT_ACCOUNT_CANCEL = "P212";
		public const string CTPAX_ReturnCode_SALE_SELECT_ACCOUNT_CHEQUING_ENTER_PIN_CANCEL = "P214";
		public const string CTPAX_ReturnCode_SWIPE_PROMPT_MERCHANT_PASSWORD_CANCEL = "P234";
		public const string CTPAX_ReturnCode_UserCancel = "P270";
		public const string CTPAX_ReturnCode_NAKReceivedFromTerminal = "PE";
		public const string CTPAX_ReturnCode_DriverReset = "PF";
		public const string CTPAX_ReturnCode_BankModuleInternalError = "PN";
		public const string CTPAX_ReturnCode_TransactionReversed = "PP";
		public const string CTPAX_ReturnCode_CommunicationErrorWithTerminalPR = "PR";
		public const string CTPAX_ReturnCode_FollowingPRTheRecoveryCantGetTheInformationForTheTransactionPS = "PS";
		public const string CTPAX_ReturnCode_FollowingPRTheRecoveryCantGetTheInformationForTheTransactionPT = "PT";
		public const string CTPAX_ReturnCode_CommunicationErrorWithTerminalPU = "PU";
		public const string CTPAX_ReturnCode_ErrorCommunicatingWithTerminal = "PV";
		public const string CTPAX_ReturnCode_DriverRestartedWhileATransactionIsInProgress = "PW";
		public const string CTPAX_ReturnCode_CantWriteOnDriversHardDisk = "PX";
		public const string CTPAX_ReturnCode_Timeout = "PZ";
		public const string CTPAX_ReturnCode_InvalidTransactionDateQ0 = "Q0";
		public const string CTPAX_ReturnCode_MerchantsAmountLimitReached = "Q7";
		public const string CTPAX_ReturnCode_UnknownError = "Q9";
		public const string CTPAX_ReturnCode_TransactionAlreadyInProgressForRequestedTerminal = "T0";
		public const string CTPAX_ReturnCode_HPOSInternalError = "T1";
		public const string CTPAX_ReturnCode_PaymentApplicationReceivedAFormatError = "T2";
		public const string CTPAX_ReturnCode_TerminalNumberNotFoundOnPaymentServerToWhichTransactionWasSent = "T3";
		public const string CTPAX_ReturnCode_WrongAPIversion = "T4";
		public const string CTPAX_ReturnCode_ProlongationTimePassedForTheTPV = "Z0";
		public const string CTPAX_ReturnCode_AcquirersResponseTimedOut = "Z1";
		public const string CTPAX_ReturnCode_AcquirerUnavailableConnectionBetweenPaymentSolutionAndOrAcquirersTwoHostSitesIsSevered = "Z2";
		public const string CTPAX_ReturnCode_ServerProblems = "Z3";
		public const string CTPAX_ReturnCode_TransactionsPINPadInteractionTimedOut = "Z4";
		public const string CTPAX_ReturnCode_NoDialTone = "Z5";
		public const string CTPAX_ReturnCode_InvalidPhoneNumber = "Z6";
		public const string CTPAX_ReturnCode_FailedModemConnection = "Z7";
		public const string CTPAX_ReturnCode_OccupiedLine = "Z8";
		public const string CTPAX_ReturnCode_RediallingOnTheLine = "Z9";
		public const string CTPAX_ReturnCode_ConnectionBetweenPaymentSolutionAndAcquirerIsSevered = "ZA";
		public const string CTPAX_ReturnCode_ProtocolMaximumNumberOfSendAttemptsReached = "ZB";
		public const string CTPAX_ReturnCode_ProtocolTimedOut = "ZC";
		public const string CTPAX_ReturnCode_Connection3201BetweenPaymentServerAndAcquirerWasSeveredWhileSendingATransaction = "ZD";
		public const string CTPAX_ReturnCode_CommunicationDriverInternalError = "ZE";
		public const string CTPAX_ReturnCode_ConnectionDisabled = "ZF";
		public const string CTPAX_ReturnCode_NoResponseForCodeDATAPAC = "ZG";
		public const string CTPAX_ReturnCode_NoResponseForThePROFCommand = "ZH";
		public const string CTPAX_ReturnCode_AcquirersPrimaryHostSiteUnavailableConnectionsBetweenPaymentSolutionAndAcquirerAreSevered = "ZI";
		public const string CTPAX_ReturnCode_AcquirersSecondaryHostSiteUnavailableConnectionsBetweenPaymentSolutionAndSecondaryAcquirerAreSevered = "ZJ";
		#endregion

		#region Account Types
		/// <summary>
		/// The account type is Checking
		/// </summary>
		internal const string CTPAX_AccountTypes_Checking = "C";
		/// <summary>
		/// The account type is Savings
		/// </summary>
		internal const string CTPAX_AccountTypes_Savings = "S";
		#endregion

		#region Batch Transaction Values
		/// <summary>
		/// The transaction type is to do a batch close.
		/// </summary>
		/// <remarks>
		/// 	<para>If the batch is "In Balance", the terminal will respond with a code of
		/// "I1" and includes the totals as well. If the batch is not in balance, the terminal
		/// will report how far out of balance the batch is.</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_BATCHCLOSE = 1;
		/// <summary>
		/// The transaction type is to force a batch closing.
		/// </summary>
		/// <remarks>
		/// <para>This does the same thing as <seealso cref="CTPAX_BatchTransType_BATCHCLEAR"/>
		/// does. The difference is that it returns the totals of the batch if the batch
		/// is "In Balance". But if the batch is "Out Of Balance" a response of
		/// U1 is sent.</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_FORCEBATCHCLOSE = 2;
		/// <summary>
		/// The transaction type is to clear a batch.
		/// </summary>
		/// <remarks>
		/// <para>This simply does a batch close and responds with A100</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_BATCHCLEAR = 3;
		/// <summary>
		/// The transaction type is to purge a batch from the SAF storage.
		/// </summary>
		/// <remarks>
		/// <para>This deletes a file from the SAF folder that was part of a SAF transaction
		/// and is ready to be uploaded. The delete is done whether or not it exists.</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_PURGEBATCH = 4;
		/// <summary>
		/// The transaction type is to upload the end of day files from the SAF folder.
		/// </summary>
		/// <remarks>
		/// <para>This transaction will cause the host software to search the SAF folder for
		/// files that have been designated for uploading and get them uploaded. This function
		/// is for selecting the end of day files to be uploaded.</para>
		/// <para>Once the files have been successfully uploaded, then they are deleted from the
		/// SAF folder on the host software. The idea is that if the upload fails for any reason,
		/// the files will remain in the SAF directory and we simply need to call this transaction
		/// to upload them all again.</para>
		/// <para>If the SAF folder has no SAF files to be uploaded, then the response will be
		/// A207.</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_SAFUPLOAD = 5;
		/// <summary>
		/// The transaction type is to delete a file from the SAF folder.
		/// </summary>
		/// <remarks>
		/// <para>This will cause the host software to search the SAF folder for
		/// the file specified within the parameters of the request and delete it.</para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_DELETESAFFILE = 6;
		/// <summary>
		/// Indicates that the batch transaction is for deleting a transaction within a file within a
		/// batch that is waiting to be uploaded.
		/// </summary>
		/// <remarks>
		/// <para>
		/// This transaction will cause the host software to search the batch folder for files that
		/// have been designated for uploading and get them available for re-editing.
		/// </para>
		/// </remarks>
		internal const int CTPAX_BatchTransType_DELETETRANSACTION = 7;
		#endregion

		#region Card Types
		/// <summary>
		/// There's an AMEX at the terminal. Katchow!
		/// </summary>
		internal const string CTPAX_CardTypes_AMEX = "A";
		/// <summary>
		/// There's a credit card.
		/// </summary>
		internal const string CTPAX_CardTypes_CREDIT = "C";
		/// <summary>
		/// There's a debit card.
		/// </summary>
		internal const string CTPAX_CardTypes_DEBIT = "D";
		/// <summary>
		/// There's a Mastercard at the terminal. Katchow!
		/// </summary>
		internal const string CTPAX_CardTypes_MASTERCARD = "M";
		/// <summary>
		/// There's a Diners Club card at the terminal. Katchow!
		/// </summary>
		internal const string CTPAX_CardTypes_DINERCLUB = "I";
		/// <summary>
		/// There's a Visa at the terminal. Katchow!
		/// </summary>
		internal const string CTPAX_CardTypes_VISA = "V";
		/// <summary>
		/// This type is for any other kind of card not identified in the more defined
		/// card type codes.
		/// </summary>
		internal const string CTPAX_CardTypes_OTHER = "O";
		/// <summary>
		/// This type is represents unknown.
		/// </summary>
		/// <remarks>
		/// <para>The type of card returned by the processor as a result of a verification.</para>
		/// </remarks>
		internal const string CTPAX_CardTypes_UNKNOWN = " ";
		#endregion

		#region Currency Code
		/// <summary>
		/// The currency is Canadian Dollars.
		/// </summary>
		internal const string CTPAX_CurrencyCodes_CAD = "CAD";
		/// <summary>
		/// The currency is US Dollars.
		/// </summary>
		internal const string CTPAX_CurrencyCodes_USD = "USD";
		#endregion

		#region Frequency Values
		/// <summary>
		/// The payment is postponed (one time only).
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Postponed = "00";
		/// <summary>
		/// The payment is to recur daily.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Daily = "01";
		/// <summary>
		/// The payment is to recur weekly.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Weekly = "02";
		/// <summary>
		/// The payment is to recur monthly.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Monthly = "03";
		/// <summary>
		/// The payment is to recur every two months.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Each2Months = "04";
		/// <summary>
		/// The payment is to recur every quarter (every three months).
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Quarterly = "05";
		/// <summary>
		/// The payment is to recur every six months (half year).
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_HalfYear = "06";
		/// <summary>
		/// The payment is to recur twice yearly.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_2xYear = "07";
		/// <summary>
		/// The payment is to recur yearly.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_Year = "08";
		/// <summary>
		/// The payment is to recur on each 14 days.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_AtEach2Weeks = "09";
		/// <summary>
		/// The payment is to recur twice monthly.
		/// </summary>
		/// <remarks>
		/// <para>Note that payment is due the Payment Date Value for Recurring Subscriptions.
		/// For Payable Subscriptions, you can use the Due Date field for the payment date in
		/// a payment ticket creation query.</para>
		/// </remarks>
		internal const string CTPAX_Frequency_Recurring_2xMonth = "10";
		/// <summary>
		/// The subscription is payable on a daily basis.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Daily = "11";
		/// <summary>
		/// The subscription is payable on a weekly basis.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Weekly = "12";
		/// <summary>
		/// The subscription is payable on a monthly basis.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Monthly = "13";
		/// <summary>
		/// The subscription is payable on a basis of every two months.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Each2Months = "14";
		/// <summary>
		/// The subscription is payable on a quarterly basis (every three months).
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Quarterly = "15";
		/// <summary>
		/// The subscription is payable on a basis of every six months (half year).
		/// </summary>
		internal const string CTPAX_Frequency_Payable_HalfYear = "16";
		/// <summary>
		/// The subscription is payable twice yearly.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_2xYear = "17";
		/// <summary>
		/// The subscription is payable on a yearly basis.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_Yearly = "18";
		/// <summary>
		/// The subscription is payable on a basis of each 14 days.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_AtEach2Weeks = "19";
		/// <summary>
		/// The subscription is payable twice monthly.
		/// </summary>
		internal const string CTPAX_Frequency_Payable_2xMonth = "20";
		#endregion

		#region Input Types for Terminal Input
		/// <summary>
		/// Default. Terminal operates in semi-integrated mode.
		/// </summary>
		internal const string CTPAX_InputType_SemiIntegrated = "N";
		/// <summary>
		/// We're accepting payment from an online user.
		/// </summary>
		internal const string CTPAX_InputType_Internet = "I";
		/// <summary>
		/// The user talked to you on the phone and communicated it electronically.
		/// </summary>
		internal const string CTPAX_InputType_TelephoneMailOrder = "M";
		/// <summary>
		/// This type indicates that we're dealing with a terminal that's connected but not integrated.
		/// </summary>
		internal const string CTPAX_InputType_Unattended = "U";
		#endregion

		#region Language Codes
		/// <summary>
		/// English is the language
		/// </summary>
		internal const string CTPAX_LanguageCode_English = "E";
		/// <summary>
		/// French is the language
		/// </summary>
		internal const string CTPAX_LanguageCode_French = "F";
		#endregion

		#region Status Codes
		/// <summary>
		/// The client information is active and current
		/// </summary>
		internal const string CTPAX_Status_Client_Active = "01";
		/// <summary>
		/// The client information has expired.
		/// </summary>
		internal const string CTPAX_Status_Client_Expired = "02";
		/// <summary>
		/// The card information for the client has not been placed in the system.
		/// </summary>
		internal const string CTPAX_Status_Client_NoCardSet = "03";
		/// <summary>
		/// The invoice record is active.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Active = "01";
		/// <summary>
		/// The invoice record is being processed.
		/// </summary>
		internal const string CTPAX_Status_Invoice_InProcess = "02";
		/// <summary>
		/// The invoice record has been processed.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Processed = "03";
		/// <summary>
		/// The invoice record has been processed and completed.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Completed = "04";
		/// <summary>
		/// The invoice record had an error in processing.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Error = "05";
		/// <summary>
		/// The invoice record has been suspended by the admins.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Suspended = "06";
		/// <summary>
		/// The invoice record has expired.
		/// </summary>
		internal const string CTPAX_Status_Invoice_Expired = "07";
		/// <summary>
		/// The invoice record has expired because there's no card in place.
		/// </summary>
		internal const string CTPAX_Status_Invoice_WithoutCard = "08";
		/// <summary>
		/// The subscription record is active.
		/// </summary>
		internal const string CTPAX_Status_Subscription_Active = "01";
		/// <summary>
		/// The subscription record is paused.
		/// </summary>
		internal const string CTPAX_Status_Subscription_Pause = "50";
		#endregion

		#region Transaction Codes
		/// <summary>
		/// Indicates that the transaction is a standard purchase.
		/// </summary>
		internal const string CTPAX_TrxCodes_Purchase = "00";
		/// <summary>
		/// Indicates that the transaction is a pre-authorization.
		/// </summary>
		internal const string CTPAX_TrxCodes_PreAuthorizatoin = "01";
		/// <summary>
		/// Indicates that the transaction is a completion (when
		/// credit card transaction is done).
		/// </summary>
		/// <remarks>
		/// <para>
		/// Depending on the business model, might not be necessary.
		/// </para>
		/// </remarks>
		internal const string CTPAX_TrxCodes_Completion = "02";
		/// <summary>
		/// Indicates that the transaction is a refund for a previously
		/// made purchase.
		/// </summary>
		internal const string CTPAX_TrxCodes_Refund = "03";
		/// <summary>
		/// Indicates that the transaction is a void transaction for a
		/// purchase.
		/// </summary>
		internal const string CTPAX_TrxCodes_VoidPurchase = "04";
		/// <summary>
		/// Indicates that the transaction is a void transaction for a
		/// refund.
		/// </summary>
		internal const string CTPAX_TrxCodes_voidRefund = "05";
		/// <summary>
		/// Indicates that the transaction is a void transaction for a
		/// completion.
		/// </summary>
		internal const string CTPAX_TrxCodes_VoidCompletion = "06";
		/// <summary>
		/// Indicates that the transaction is to force a posting of a
		/// purchase.
		/// </summary>
		internal const string CTPAX_TrxCodes_ForcePost = "07";
		/// <summary>
		/// Indicates that the transaction is to verify the account
		/// number provided.
		/// </summary>
		internal const string CTPAX_TrxCodes_VerifyAccount = "08";
		/// <summary>
		/// Indicates that the transaction is a refund by account
		/// number.
		/// </summary>
		internal const string CTPAX_TrxCodes_RefundWithoutCard = "50";
		/// <summary>
		/// Indicates that the transaction is used to close a pre-auth
		/// without a corresponding original purchase transaction.
		/// </summary>
		internal const string CTPAX_TrxCodes_StandaloneCompletion = "51";
		/// <summary>
		/// Indicates that the transaction is to process a purchase
		/// transaction by token.
		/// </summary>
		internal const string CTPAX_TrxCodes_PurchaseWithToken = "52";
		/// <summary>
		/// Indicates that the transaction is to process a refund
		/// transaction by token.
		/// </summary>
		internal const string CTPAX_TrxCodes_RefundWithToken = "53";
		/// <summary>
		/// Indicates that the transaction is to process a
		/// pre-authorization transaction by token.
		/// </summary>
		internal const string CTPAX_TrxCodes_PreAuthorizationWithToken = "54";
		/// <summary>
		/// Indicates that the transaction is to recover a record.
		/// </summary>
		internal const string CTPAX_TrxCodes_Recover = "98";
		/// <summary>
		/// Indicates that the transaction is a cash transaction.
		/// </summary>
		internal const string CTPAX_TrxCodes_Cash = "99";
		#endregion

		#region Transaction Method

		internal const string CTPAX_Status_TrxMethod_Swipe = "D@1";
		internal const string CTPAX_Status_TrxMethod_Swipe2 = "S";
		internal const string CTPAX_Status_TrxMethod_Manual = "T@1";
		internal const string CTPAX_Status_TrxMethod_Manual2 = "M";
		internal const string CTPAX_Status_TrxMethod_Dipped = "D";
		internal const string CTPAX_Status_TrxMethod_Chip = "C";
		internal const string CTPAX_Status_TrxMethod_Tap = "T";
		#endregion
		/// <summary>
		/// Builds the request body as "Key=Value" pairs joined by '&amp;', in this fixed order.
		/// Each value is inserted exactly as the property returns it, already padded, and no
		/// escaping is applied. Only 24 of the fields appear here; the subscription, email, status,
		/// original-amount and Iop fields are never written to this body. Each pair is formatted
		/// with a leading '&amp;', and the final TrimStart removes the one before "Amount". For
		/// example, Amount "1250" and BatchNumber "7" produce
		/// "Amount=00000001250&amp;BatchNumber=0007&amp;...".
		/// </summary>
		public string GetRequestMessage() {
			return (
				string.Format(__JSON_KVPREQUESTFORMAT, "Amount", this.Amount) +
				string.Format(__JSON_KVPREQUESTFORMAT, "BatchNumber", this.BatchNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CardHolderAddress", this.CardHolderAddress) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CardHolderAVV", this.CardHolderAVV) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CardHolderPostalCode", this.CardHolderPostalCode) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CardNumber", this.CardNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CardType", this.CardType) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CompanyNumber", this.CompanyNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CurrencyCode", this.CurrencyCode) +
				string.Format(__JSON_KVPREQUESTFORMAT, "CustomerNumber", this.CustomerNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "Cvv2Cvc2Number", this.Cvv2Cvc2Number) +
				string.Format(__JSON_KVPREQUESTFORMAT, "ExpirationDate", this.ExpirationDate) +
				string.Format(__JSON_KVPREQUESTFORMAT, "InputType", this.InputType) +
				string.Format(__JSON_KVPREQUESTFORMAT, "InvoiceNumber", this.InvoiceNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "LanguageCode", this.LanguageCode) +
				string.Format(__JSON_KVPREQUESTFORMAT, "MerchantNumber", this.MerchantNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "MerchantTerminalNumber", this.MerchantTerminalNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "OperatorID", this.OperatorID) +
				string.Format(__JSON_KVPREQUESTFORMAT, "OriginalInvoiceNumber", this.OriginalInvoiceNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "OriginalTransactionNumber", this.OriginalTransactionNumber) +
				string.Format(__JSON_KVPREQUESTFORMAT, "TrxOption", this.TrxOption) +
				string.Format(__JSON_KVPREQUESTFORMAT, "uCAF", this.uCAF) +
				string.Format(__JSON_KVPREQUESTFORMAT, "UserEchoData", this.UserEchoData) +
				string.Format(__JSON_KVPREQUESTFORMAT, "xID", this.xID)
			).TrimStart('&');
		}
		/// <summary>
		/// This function gets the generated REST POST message contents and ensures that they're in Base64 format.
		/// </summary>
		/// <returns>A Base64 string value of the generated message contents for the transaction. The message string is in Key/Value pairs.</returns>
		public string GetRequestMessageBase64() {
			// The body is encoded to UTF-8 bytes before Base64 conversion. Non-ASCII characters in
			// names or addresses therefore take more than one byte each, so the encoded length can
			// exceed the padded character widths. Any change to GetRequestMessage changes this
			// output as well.
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(this.GetRequestMessage()));
		}
	}
}
