/*
 * Holds POS checks that terminals can look up and pay, as a synchronized list of QueuedCheck
 * entries. Checks enter through AddCheck, which updates the amount of a match with no payments or
 * else appends a new entry. They leave through the clear and remove methods, while GetChecks,
 * GetQueuedCheck and the other queries filter by server, table, check number and split. All public
 * methods except RemoveByCheckNumber lock the queue itself, so a search and the change based on it
 * happen together. QueuedCheck wraps one POSCheck with its split flag, servicing terminal and
 * transaction id, and derives its paid and split state from that check.
 */
using System.Collections.Generic;
using System.Linq;
using ca.renvolia.POS;

namespace ca.renvolia.TablePay
{
    public class TablePayQueue : SynchronizedCollection<TablePayQueue.QueuedCheck>
    {
        public TablePayQueue() : base() { }
        #region Public Methods

        public void AddCheck(POSCheck posCheck, bool allowSplit = true, string servicingTerminal = "")
        {
            // The search and the Add run under the same lock, so another thread cannot add the
            // same check between them.
            lock (this)
            {
                // A splitNumber of 0 on the incoming check matches any split with the same number.
                // For example, adding check "12" split 0 while "12" split 2 is queued finds that
                // queued entry.
                QueuedCheck queuedCheck = this.FirstOrDefault(x => x.Check.number == posCheck.number && (posCheck.splitNumber == 0 || x.Check.splitNumber == posCheck.splitNumber));
                // A match that already has payments keeps its amount, and a separate new entry for
                // the same check is appended below.
                if (queuedCheck != null && queuedCheck.Check.payments.Count == 0)
                {
                    queuedCheck.Check.amount = posCheck.amount;
                }
                else
                {
                    queuedCheck = new QueuedCheck
                    {
                        AllowSplit = allowSplit,
                        Check = new POSCheck(posCheck.XML),
                        ServicingTerminal = servicingTerminal
                    };

                    this.Add(queuedCheck);
                }
            }

        }

        public void ClearCheck(string checkNumber, int splitNumber = 0)
        {
            lock (this)
            {
                try
                {
                    // Removes only the first match. With splitNumber 0, that is whichever split of
                    // the check comes first in the list.
                    this.Remove(this.FirstOrDefault(x => x.Check.number == checkNumber && (splitNumber == 0 || x.Check.splitNumber == splitNumber)));
                }
                finally
                { }
            }
        }

        public void ClearQueue()
        {
            lock (this)
            {
                this.Clear();
            }
        }

        public void ClearTable(string tableNumber)
        {
            lock (this)
            {
                // ToList snapshots the matches first, so removing entries does not change the
                // sequence being enumerated.
                this.Where(x => x.Check.tableNumber == tableNumber).ToList().ForEach(x => this.Remove(x));
            }
        }

        public List<POSCheck> GetChecks(int serverNumber = 0, string tableNumber = "", string checkNumber = "", bool includePaid = false)
        {
            lock (this)
            {
                List<POSCheck> results = new List<POSCheck>();

                // A zero or blank argument turns that filter off. Server numbers are compared as
                // text, so 7 matches "7" but not "07". Unless includePaid is set, entries with a
                // Balance of zero or below are left out.
                this.Where(x => (serverNumber == 0 || (serverNumber != 0 && x.Check.server == serverNumber.ToString())) && (string.IsNullOrWhiteSpace(tableNumber) || (!string.IsNullOrWhiteSpace(tableNumber) && x.Check.tableNumber == tableNumber)) && (string.IsNullOrWhiteSpace(checkNumber) || (!string.IsNullOrWhiteSpace(checkNumber) && x.Check.number == checkNumber)) && (includePaid || (!includePaid && (!x.IsPaid)))).ToList().ForEach(x =>
                {
                    // Each result is a new POSCheck set from the queued check's XML, not the
                    // queued object itself.
                    results.Add(new POSCheck { XML = x.Check.XML });
                });

                // Check numbers sort as strings, so "10" comes before "9".
                return results.OrderBy(x => x.number).ThenBy(x => x.splitNumber).ToList();
            }
        }

        public QueuedCheck GetQueuedCheck(string checkNumber)
        {
            lock (this)
            {
                // Sorting first makes the lowest split of a check number the one returned. With
                // splits 1 and 2 of "12" queued, split 1 comes back.
                return this.OrderBy(x => x.Check.number).ThenBy(x => x.Check.splitNumber).FirstOrDefault(x => x.Check.number == checkNumber);
            }
        }

        public bool HasChecksToBeSettled(int serverNumber = 0, string tableNumber = "", string checkNumber = "")
        {
            lock (this)
            {
                // GetChecks takes the same lock again. C# locks are re-entrant on one thread, so
                // this does not deadlock.
                List<POSCheck> checks = this.GetChecks(serverNumber, tableNumber, checkNumber, false);
                return checks.Count > 0;
            }
        }

        public bool IsTableLoaded(int tableNumber)
        {
            lock (this)
            {
                // The int is turned into text, so table 5 matches "5" but not "05". Paid checks
                // count too.
                return this.Where(x => x.Check.tableNumber == tableNumber.ToString()).ToList().Count > 0 ? true : false;
            }
        }

        public void SetCheckServicingTerminal(string checkNumber, string terminalId)
        {
            lock (this)
            {
                try
                {
                    // Only the first entry with that number is updated, whatever its split.
                    QueuedCheck queuedCheck = this.FirstOrDefault(x => x.Check.number == checkNumber);
                    if (queuedCheck != null)
                        queuedCheck.ServicingTerminal = terminalId;
                }
                finally
                { }
            }
        }

        #endregion

        public void RemoveByCheckNumber(string checkNumber)
        {
            try
            {
                // The search runs outside the lock, and only each removal is locked. ToList
                // snapshots the matches before any removal, and any exception is swallowed.
                foreach (QueuedCheck check in (this.Where(x => x.Check.number == checkNumber)).ToList())
                {
                    RemoveQueuedCheck(check);
                }
            }
            catch (System.Exception)
            {
                // could not be accomplished
            }
        }

        #region PRIVATE METHODS
        public void RemoveQueuedCheck(QueuedCheck check)
        {
            lock (this)
            {
                Remove(check);
            }
        }
        #endregion

        /// <summary>
        /// Class contains a Renvolia POSCheckRecord and adds some business logic
        /// for splitting payments, status determination, and ease-of-use when
        /// adding payments to the check.
        /// </summary>
        public class QueuedCheck
        {
            #region Public Property Methods
            public bool AllowSplit
            {
                get { return _allowSplit; }
                set { _allowSplit = value; }
            }


            public int Balance
            {
                get
                {
                    // Read from the POSCheck's own balance value, not computed by GetBalance.
                    return _posCheck.balance;
                }
            }
            public POSCheck Check
            {
                get { return _posCheck; }
                set { _posCheck = value; }
            }

            public bool IsPaid
            {
                get
                {
                    // A balance of zero or below counts as paid, so an overpaid check is paid too.
                    return this.Balance <= 0;
                }
            }

            public bool IsSplit
            {
                get
                {
                    // SplitCheck numbers its splits from 1, so 0 marks an unsplit check.
                    return Check.splitNumber > 0;
                }
            }

            public string RenvoliaTransId
            {
                get { return _renvoliaTransId; }
                set { _renvoliaTransId = value; }
            }
            public string ServicingTerminal
            {
                get { return _servicingTerminal; }
                set { _servicingTerminal = value; }
            }
            #endregion

            #region Public Methods
            public void ApplyPayment(int amount)
            {
                Check.payments.Add(amount);
            }

            public void ApplyRefund(int amount)
            {
                Check.payments.Add(System.Math.Abs(amount));
            }

            public List<POSCheck> SplitCheck(int numberOfSplits)
            {
                List<POSCheck> splittedChecks = new List<POSCheck>();

                // The remainder is spread one unit at a time over the first splits; 1000 over 3
                // gives 334, 333, 333. A numberOfSplits of 0 throws DivideByZeroException here.
                int amountRemainder = (this._posCheck.amount % numberOfSplits);
                int splitAmount = this._posCheck.amount / numberOfSplits;

                for (int i = 1; i <= numberOfSplits; i++)
                {
                    int thisAmount = splitAmount;
                    if (amountRemainder > 0)
                    {
                        thisAmount = thisAmount + 1;
                        amountRemainder--;
                    }

                    // Each split starts from the original's XML and then takes its own amount and
                    // a split number counting up from 1. Neither the queue nor this check is
                    // changed.
                    POSCheck tmp = new POSCheck { XML = _posCheck.XML };
                    tmp.amount = thisAmount;
                    tmp.splitNumber = i;

                    splittedChecks.Add(tmp);
                }

                return splittedChecks;
            }
            #endregion

            #region Private Variables
            /// <summary>
            /// Default for a QueuedCheck built without setting AllowSplit. AddCheck always sets it
            /// explicitly.
            /// </summary>
            private bool _allowSplit = true;
            private string _renvoliaTransId = string.Empty;
            private POSCheck _posCheck = null;

            private string _servicingTerminal = string.Empty;
            #endregion

            #region Private Methods

            private int GetBalance()
            {
                // Amount minus the sum of payments: an amount of 5000 with payments of 2000 and
                // 1000 gives 2000.
                int amount = Check.amount;
                int payments = Check.payments.Sum();

                return (amount - payments);
            }
            #endregion


        }
    }
}
