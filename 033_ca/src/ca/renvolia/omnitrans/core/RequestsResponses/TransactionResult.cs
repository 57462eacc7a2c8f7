/*
 * Carries one payment transaction's outcome as settable properties, covering amounts, card and EMV
 * data, host response, receipts and device details. Its only logic is SetDate, which keeps Date
 * and the text DateStamp in step.
 */
using System;

namespace ca.renvolia.omnitrans.core.RequestsResponses
{
	public class TransactionResult
	{
        /// <summary>
        /// Named integer codes; Source is a plain Int32, and nothing here checks it against them.
        /// </summary>
        public const Int32 SOURCE_RENVOLIA_FOR_WINDOWS = 1;
        public const Int32 SOURCE_RENVOLIA_FOR_ANDROID = 2;
        public const Int32 SOURCE_TRANSACTALL_ECOMMERCE = 10;

		public String Address1 { get; set; }
		public String Address2 { get; set; }
		public String Address3 { get; set; }

		public Int64 Amount		{ get; set; }
		public Int64 AmountApproved { get; set; }
		public String ApprovalCode { get; set; }
		/// <summary>
		/// Nullable numeric properties tell a value that was never supplied apart from zero, while
		/// Amount and AmountApproved always hold a number, 0 by default.
		/// </summary>
		public Int64? Balance		{ get; set; }
		public Int32? Batch { get; set; }
		public String CardNumber	{ get; set; }
		public String CardType		{ get; set; }
		public String CashierId	{ get; set; }
		public String City			{ get; set; }
		public String ClientId		{ get; set; }
		public String Country		{ get; set; }
		public String CurrencyCode { get; set; }
		public String CustomerReceipt { get; set; }
		public String DateStamp	{ get; set; }
		public String DeviceId			{ get; set; }
		public String DeviceType { get; set; }
		public String DeviceProcessor { get; set; }
		public Int64? Donation { get; set; }
		public String Email		{ get; set; }
		public String EmployeeId	{ get; set; }
		public String EmployeeName { get; set; }
		public String EMVAID { get; set; }
		public String EMVAppLabel { get; set; }
		public String EMVTVI { get; set; }
		public String EMVTSR { get; set; }
		public String FirstName	{ get; set; }
		public String HostResponseCode { get; set; }
		public String HostResponseMessage { get; set; }
		public Int32 IDBillfoldId { get; set; }
		public String InvoiceNumber { get; set; }
		public String Language		   { get; set; }
		public String LastName { get; set; }
		public String LocationId		{ get; set; }
		public String MerchantId		{ get; set; }
		public String MerchantReceipt	{ get; set; }
		public String OrigAuthCode	{ get; set; }
		public String OrigInvNumber	{ get; set; }
		public String Phone { get; set; }
		public String Processor		{ get; set; }
		public String Province			{ get; set; }
		public String PostalCode { get; set; }
		public String PosTransId		{ get; set; }
		public String RegisterId		{ get; set; }
		public Int32? ResponseCode	{ get; set; }
		public String ResponseMessage { get; set; }
		public Int32? Sequence		{ get; set; }
		public String SequenceAlternate { get; set; }
		public Int64? Surcharge		{ get; set; }
		public Int32 Source { get; set; }
		public String TerminalId		{ get; set; }
		public String TerminalReferenceNumber { get; set; }
		public Int64? Tip { get; set; }
		public Int64? TipAmtCustomer { get; set; }
		public Int64? TipAmtIncluded { get; set; }
		public String Token			{ get; set; }
		public Boolean? TokenRequested { get; set; }
		public Int64? TransId		{ get; set; }
		public Int64? TransType { get; set; }


        /// <summary>
        /// Sets both date forms from one value. DateStamp is 14 digits with no separators, year
        /// first and in 24-hour time, so it sorts in time order as text. Assigning Date directly
        /// does not update DateStamp.
        /// </summary>
        public void SetDate(DateTime date) {
            Date = date;
            DateStamp = date.ToString("yyyyMMddHHmmss");
        }

        /// <summary>
        /// Defaults to the time of construction, while DateStamp stays null until SetDate is
        /// called.
        /// </summary>
        public DateTime Date { get; set; } = DateTime.Now;
    }
}
