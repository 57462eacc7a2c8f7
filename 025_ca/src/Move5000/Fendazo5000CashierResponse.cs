/*
 * Holds a cashier response as plain properties and classifies its status code. IsPaymentResponse
 * and SetCompleted both parse the status string each time they are called. Data, and the payment,
 * card and receipt objects nested under it, start null until assigned.
 */
using Newtonsoft.Json;
using System;

namespace Move5000
{
    public class Fendazo5000CashierResponse
    {
        public bool Completed = false;
        
        public bool IsPaymentResponse 
        { 
            get
            {
                return GetIsPaymentResponse(); 
            } 
        }

        private bool GetIsPaymentResponse()
        {
            int value = 0;
            // TryParse makes an empty or non-numeric status return false. Accepted codes are 207,
            // 210-211, 450-455 and 460-463; for example, "452" is true while "456" and "208" are
            // false. Because && binds tighter than ||, each range is tested as a pair.
            if (Int32.TryParse(this.status, out value))
            {
                if((value >= 210 && value <= 211) || 
                    value == 207 ||
                    value >= 450 && value <=455 || 
                    value >= 460 && value <= 463)
                {
                    return true;
                }
            }
            return false;
        }
        public bool SetCompleted()
        {
            try
            {
                // int.Parse throws on an empty or non-numeric status, and the catch below turns
                // that into false.
                int status = int.Parse(this.status);
                if(status == 201 || status == 202)
                {
                    return false;
                }
                // Codes 203 to 499 return true, for example "204" or "452". 201 and 202 are
                // handled above, and "500" or "200" fall through to false. The method only returns
                // a result; it does not change Completed.
                if (status > 202 && status < 500)
                {
                    return true;
                }

                return false;
            }
            catch
            { }
            return false;
        }
        public string RequestId { get; set; } = string.Empty;
        public string IdempotencyKey { get; set; } = string.Empty;
        public string TransactionId { get; set; } = string.Empty;
        public string ResponseTimestamp { get; set; } = string.Empty;
        public Fendazo5000CashierResponseData Data { get; set; }

        public string status { get; set; } = string.Empty;
        public string StatusDesc { get; set; } = string.Empty;

    }

    public class Fendazo5000CashierResponseData
    {
        public string saf { get; set; } = string.Empty;
        public Fendazo5000CashierResponsePayment Payment { get; set; }
        public MessageElements.Receipt receipt { get; set; }
    }

    public class Fendazo5000CashierResponsePayment
    {
        public string TenderType { get; set; } = string.Empty;
        public int ApprovedAmount { get; set; }
        public Fendazo5000CashierResponseCard Card { get; set; }
        public int tipAmount { get; set; }
        public int surcharge { get; set; }
        public int cashback { get; set; }
        public bool SignatureRequired { get; set; }

    }

    public class Fendazo5000CashierResponseCard
    {
        public string CardType { get; set; } = string.Empty;
        public string LastDigits { get; set; } = string.Empty;
        public string AuthNumber { get; set; } = string.Empty;
        public string referenceNumber { get; set; } = string.Empty;
    }

}
