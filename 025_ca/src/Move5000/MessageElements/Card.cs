/*
 * Card details of a payment, filled from the payment.card element of an incoming table-pay
 * request.
 */
namespace Move5000.MessageElements
{
    public class Card
    {
        public string       AuthNumber          = string.Empty;
        public string       CardType            = string.Empty;
        public string       ReferenceNumber     = string.Empty;
        public string       LastDigits          = string.Empty;
    }
}
