/*
 * Serializable table-pay options that extend BaseApplicationSettings and are carried in
 * TerminalSettings.ApplicationDefaults. They cover card entry, check and table display, query
 * options, payment types and the host connection. Several names match OperationModeSettings, but
 * the defaults differ: for example, EnableTip is true here and false there.
 */
using System;

namespace ca.renvolia.core.renvoliaforandroid
{
	[Serializable]
	public class TablePaySettings : BaseApplicationSettings
	{
		/// <summary>
		/// This field and the two Operation_ values are public fields, while the rest are
		/// properties.
		/// </summary>
		public Boolean OtherOptions_GiftCards_SellGiftCard = false;

		public Boolean CardEntryMethods_Manual { get; set; } = false;
		public Boolean CardEntryMethods_Swipe { get; set; } = true;
		public Boolean CardEntryMethods_Chip { get; set; } = true;
		public Boolean CardEntryMethods_NFC { get; set; } = true;

		public Boolean CloverIdAsServerId { get; set; } = false;

		/// <summary>
		/// Seat, guest count and server number are hidden by default, while the other check and
		/// table columns below are shown.
		/// </summary>
		public Boolean Display_Checks_Seat { get; set; } = false;

		public Boolean Display_Tables_NumberOfGuests { get; set; } = false;
		public Boolean Display_Tables_ServerNumber { get; set; } = false;

		public Boolean EnableTip { get; set; } = true;

		public Boolean IgnoreServerLeadingZeros { get; set; } = true;

		public Boolean Display_Checks_Label { get; set; } = true;
		public Boolean Display_Checks_Number { get; set; } = true;
		public Boolean Display_Tables_Amount { get; set; } = true;
		public Boolean Display_Tables_Name { get; set; } = true;
		public Boolean Display_Tables_Number { get; set; } = true;
		public Boolean Display_Tables_NumberOfChecks { get; set; } = true;

		
		public String HostIp { get; set; } = String.Empty;
		/// <summary>
		/// The port is stored as text rather than a number and defaults to 33000, while HostIp
		/// starts empty.
		/// </summary>
		public String HostPort { get; set; } = "33000";

		public Boolean Operation_AutoSelectSingleCheck = true;
		public Boolean Operation_AutoSelectSingleTable = true;

		// Payment Types
		public Boolean PaymentTypes_Cash { get; set; } = false;
		public Boolean PaymentTypes_CreditDebit { get; set; } = true;
		public Boolean PaymentTypes_GiftCard { get; set; } = false;
		public Boolean PaymentTypes_OnAccount { get; set; } = false;

		public Boolean QueryBy_Check { get; set; } = true;
		public Boolean QueryBy_Server { get; set; } = true;
		public Boolean QueryBy_ServerRequired { get; set; } = true;
		public Boolean QueryBy_Table { get; set; } = true;

		public Boolean Support_Partial_Approval { get; set; } = true;

		public Boolean SwipeToLaunch { get; set; } = false;
	}
}
