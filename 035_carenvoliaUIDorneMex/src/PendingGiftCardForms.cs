using System.Windows.Forms;

namespace ca.renvolia.UI.RuntimeConfigurationConsole
{
    /// <summary>
    /// The accessory windows that the console keeps beside itself (MoveAccessoryWindows) for a
    /// pending gift card purchase or redemption. The console reads only what every form has; the
    /// pending list itself is 031's frmQueuedGiftCardTransactions (/pendingtransactions).
    /// </summary>
    public class PendingGiftCardPurchaseForm : Form
    {
        public PendingGiftCardPurchaseForm()
        {
            Text = "Pending Gift Card Purchase";
            ShowInTaskbar = false;
        }
    }

    public class PendingGiftCardRedemptionForm : Form
    {
        public PendingGiftCardRedemptionForm()
        {
            Text = "Pending Gift Card Redemption";
            ShowInTaskbar = false;
        }
    }
}
