using System;
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.core.renvoliaforandroid
{
	/// <summary>
	/// Provides the core configuration settings for use with RenvoliaFramework Android
	/// </summary>
	[Serializable]
	public class TerminalSettings
	{

		#region Application Default Values
		// Default values for all the application's supported
		[Serializable]
		public class ApplicationDefaults
		{
			/// <summary>
			/// Remains null until assigned, because no initializer is given.
			/// </summary>
			public TablePaySettings TablePayDefaults { get; set; }
		}
		#endregion

		#region Available Application Settings
		/// <summary>
		/// The values are stored as integers when serialized, so a member must not be renumbered.
		/// </summary>
		public enum APPLICATIONS
		{
			NONE = 0,
			TABLEPAY = 1
		}
		#endregion

		#region Integrated Operation Connection Types
		public enum CONNECTION_TYPES
		{
			LOCAL = 0,
			PATHWAY = 1 // Coming Soon
		}
		#endregion

		#region User Language Settings
		public enum LANGUAGES
		{
			EN = 0,
			FR = 1,
			ES = 2,
			ZH = 3,
			PA = 4,
			RU = 5,
			DE = 6
		}
		#endregion


		#region Client Appearance Support
		public enum APPEARANCES
		{
			AUTO = 0,
			BRIGHT = 1,
			DARK = 2
		}
		#endregion


		#region Operating Mode
		public enum OPERATING_MODE
		{
			SIMPLE = 0,
			MIXED = 1
		}
		#endregion

		#region Operation Modes
		public enum OPERATION_MODES
		{
			NONE = 0,
			INTEGRATED = 1,
			STANDALONE = 2
		}
		#endregion

		#region Receipt Types
		public enum RECEIPT_TYPES
		{
			TERMINAL = 0, // Processed by RenvoliaFramework
			ENHANCED = 1
		}
		#endregion

		#region Themes
		public enum THEMES
		{
			LIGHT = 0,
			DARK = 1
		}
		#endregion

		public TerminalSettings()
		{
			// The value is generated as zero-padded six digits, so 42 becomes "000042", but it is
			// held in a local and is dropped when the constructor ends.
			String password = new Random(Guid.NewGuid().GetHashCode()).Next(0, 999999).ToString().PadLeft(6, '0');
		} // TerminalSettings

		// Allows the application/device to automatically start Renvolia
		// upon the device startup being completed
		public Boolean AutoStartOnUnlock { get; set; }
		/// <summary>
		/// Every new instance gets this same PIN unless it is changed.
		/// </summary>
		public String AdminPIN { get; set; } = "9999";

		// Defines the application enabled
		public APPLICATIONS ApplicationEnabled { get; set; }
		public ApplicationDefaults Applications { get; set; } = new ApplicationDefaults();

		// Defines the connection method to use/engage
		public CONNECTION_TYPES ConnectionType { get; set; }

		public String ClientId { get; set; } = String.Empty;
		public String Currency { get; set; }

		// Defines the default operation mode (Integrated or Standalone)
		public OPERATION_MODES DefaultOperationMode { get; set; }

		// Allows the toggle for magnetic swipe for gift card entry
		public Boolean giftCardEntryDefaultMagSwipe { get; set; }

		// TESTING - Default IDBillfold to use
		public Int64 idBillfoldId { get; set; }

		/// <summary>
		/// GetHashCode can be negative, so the result may start with a minus sign. A short hash is
		/// padded on the left, so 1234 becomes "00001234", and the eight-character cut only trims
		/// values longer than that, such as "-1234567890" to "-1234567".
		/// </summary>
		public String InitializationPIN { get; set; } = Guid.NewGuid().GetHashCode().ToString().PadLeft(8, '0').Substring(0,8);

		// User interface language
		public LANGUAGES Language { get; set; }

		// Client facing user interface language
		public LANGUAGES Language_Customer { get; set; }

		// Client logo
		public Byte[] Logo { get; set; }
		// Dark theme logo
		public Byte[] Logo_Dark { get; set; }
		// Receipt logo
		public Byte[] Logo_Receipt { get; set; }

		// Defines the overall operatig mode. Either Simple or Mixed
		public OPERATING_MODE MODE { get; set; }

		// Default settings per operation mode / Default eg. Standalone & Integrated
		// APPLICATION STORES PER CLIENT (ClientConfiguration).DefaultOperationModeSettings
		// StandaloneDefault
		// IntegratedDefault
		public Dictionary<OPERATION_MODES, OperationModeSettings> OperationDefaults { get; set; } = new Dictionary<OPERATION_MODES, OperationModeSettings>();

		// Pathway Direct fields
		public Boolean PathwayDirect;

		public String ReceiptFooter { get; set; } = String.Empty;
		public String ReceiptHeader { get; set; } = String.Empty;
		public Boolean ReceiptHeaderPrintLogo { get; set; }

		public RECEIPT_TYPES ReceiptType { get; set; }

		// Require the Admin PIN to be entered in order to exit the application
		public Boolean RequireAdminPinOnExit { get; set; } = true;

		public SurveySettings SurveySettings { get; set; } = new SurveySettings();

		// TESTING - Tip Options
		public Int32 TipOption1 { get; set; } = 10;
		public Int32 TipOption2 { get; set; } = 15;
		public Int32 TipOption3 { get; set; } = 18;
		public Int32 TipOption4 { get; set; } = 20;

		// Defines the application color theme. Either LIGHT (grey/white) or DARK (black/charcoal)
		public THEMES Theme { get; set; }

		// Print CashierReceipts
		public Boolean CashierReceipts;
		// Print MerchantReceipts
		public Boolean PrintMerchantReceipt;
		// Print MID/TID
		public Boolean printMidTid;
		// Proceed to Printer Setup screen
		public Boolean PromptForReceipt;

		// Print MID/TID Masked
		public Boolean printMidTidMasked;
		
		// Printing CustomerEndorsements
		public Boolean PrintCustomerEndorsement;

		// Require confirmation of total when tipping
		public Boolean TipBypassTotalConfirmation { get; set; }

		// Port to listen for incoming requests from our Provider Applications
		public Int32 ProviderPort;

		// DONATIONS
		public DonationSettings DonationSettings { get; set; } = new DonationSettings();
	}
}
