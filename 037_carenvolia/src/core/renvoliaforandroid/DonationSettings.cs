/*
 * Serializable donation options held as public fields. Donations start disabled, with preset
 * amounts 1, 2 and 5, custom amounts allowed up to 500, round-up on, and default prompt and button
 * texts.
 */
using System;

namespace ca.renvolia.core.renvoliaforandroid
{
	[Serializable]
	public class DonationSettings
	{
		public DonationSettings()
		{
		}

		public bool donationEnabled = false;
		public bool donationOnLockScreen = false;

		public long amountPreset1 = 1;
		public long amountPreset2 = 2;
		public long amountPreset3 = 5;
		public bool enableCustomAmount = true;
		public bool enableRoundUp = true;
		public long maximumCustomAmount = 500;

		// Labels and prompts
		public string promptAddDonation = "Would you like to make a donation?";
		public string promptAmountType = "How would you like to contribute?";
		public string promptAddDonationYesButtonLabel = "YES!";
		public string promptAddDonationNoButtonLabel = "NOT TODAY";
		public string promptThankYou = "THANK YOU FOR YOUR SUPPORT";
	}
}
