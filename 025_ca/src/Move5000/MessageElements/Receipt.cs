/*
 * Holds cardholder and merchant receipt text for a check.
 */
namespace Move5000.MessageElements
{
    public class Receipt
    {
        public string cardholder    { get; set; }
        public string merchant      { get; set; }
    }
}
