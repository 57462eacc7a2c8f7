using System;

namespace BeldeTra
{
    /// <summary>
    /// Persists a transaction request while the host executes a request prevously stored in persistence queue.
    /// </summary>
    internal class QueuedTransaction
    {
        /// <summary>
        /// Amount is stored as a whole number of cents: 1234 stands for 12.34.
        /// </summary>
        private int _amount = 0;
        private string _actionType = string.Empty;
        private string _cardNumber = string.Empty;
        private string _locationId = string.Empty;
        private string _registerId = string.Empty;
        private string _requestType = string.Empty;
        private string _transactionXml = string.Empty;

        /// <summary>
        /// Get/set amount as in integer in 1/100 cents (XXXXX = $XX.XX).
        /// </summary>
        public int Amount
        {
            get
            {
                return _amount;
            }
            set
            {
                _amount = value;
            }
        }

        /// <summary>
        /// Get/set amount as in double in currency format (XX.XX = $XX.XX).
        /// </summary>
        public double AmountAsCurrency
        {
            get
            {
                // Every amount is divided by 100, so -500 is read as -5.00.
                return Convert.ToDouble(_amount) / 100;
            }
            set
            {
                // Convert.ToInt32 rounds half to even, so 12.345 * 100 = 1234.5 becomes 1234. As
                // in the getter, every value is scaled.
                _amount = Convert.ToInt32(value * 100);
            }
        }

        /// <summary>
        /// Get/set transaction type.
        /// </summary>
        public string ActionType
        {
            get
            {
                return _actionType;
            }
            set
            {
                _actionType = value;
            }
        }

        /// <summary>
        /// Get/set card number.
        /// </summary>
        public string CardNumber
        {
            get
            {
                return _cardNumber;
            }
            set
            {
                _cardNumber = value;
            }
        }

        /// <summary>
        /// Get/set location id number. Always uppercase.
        /// </summary>
        public string LocationId
        {
            // The setter already stores uppercase; calling ToUpper again here has no effect on the
            // value.
            get { return _locationId.ToUpper(); }
            // A null value throws NullReferenceException here, and Trim is applied before the
            // value is stored.
            set { _locationId = value.Trim().ToUpper(); }
        }

        /// <summary>
        /// Get/set register id. Always uppercase.
        /// </summary>
        public string RegisterId
        {
            get { return _registerId.ToUpper(); }
            set { _registerId = value.Trim().ToUpper(); }
        }
        
        /// <summary>
        /// Get/set transaction type.
        /// </summary>
        public string RequestType
        {
            get
            {
                return _requestType;
            }
            set
            {
                _requestType = value;
            }
        }

        /// <summary>
        /// Get/set transaction XML. Setting removes queued flag elements whose value is True or TRUE.
        /// </summary>
        public string TransactionXml
        {
            get
            {
                return _transactionXml;
            }
            set
            {
                // Only the exact spellings True and TRUE are removed; a flag written as true or
                // False stays in the XML. A null value throws NullReferenceException.
                _transactionXml = value.Replace("<ISQUEUED>True</ISQUEUED>", string.Empty).Replace("<ISQUEUED>TRUE</ISQUEUED>", string.Empty);
            }
        }
    }
}
