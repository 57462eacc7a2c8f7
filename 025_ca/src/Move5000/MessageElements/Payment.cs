/*
 * Payment amounts, tender type and card; the request parser fills PaidAmount, TipAmount,
 * TenderType and Card.
 */
namespace Move5000.MessageElements
{
    public class Payment
    {
        public Card         Card = new Card();

        public int          CashBack;
        public int          PaidAmount;
        
        public int          Surcharge;
        public int          TipAmount;
        public string       TenderType = string.Empty;
    }
}
