/*
 * Holds one currency's code, number and name as three public strings, all set together by the
 * constructor.
 */
namespace ZenbeVia
{
    public class ISOCurrencyCode
    {
        public string currencyCode;
        public string currencyNumber;
        public string currencyName;

        public ISOCurrencyCode(string code, string number, string name)
        {
            this.currencyCode = code;
            this.currencyNumber = number;
            this.currencyName = name;
        }
    }
}
