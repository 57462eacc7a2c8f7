using PayLTool;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Security;
using System.ComponentModel;
using System.Xml;

namespace BeldeTra
{
    /// <summary>
    /// Controller for handling queued transactions
    /// </summary>
    internal static class TransactionQueueController
    {
        /// <summary>
        /// Processes queued gift card purchase back to PayL
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <param name="requestTransId">POS Request TransId</param>
        /// <param name="cashier">POS Cashier ID</param>
        /// <returns>Rendering instructions</returns>
        internal static string CompleteQueuedGiftCardPurchase(string location, string register, string requestTransId, string cashier)
        {
            // Queue keys are stored upper-cased, and dictionary lookups are case-sensitive, so
            // callers may pass any casing. A null location or register throws here.
            location = location.ToUpper();
            register = register.ToUpper();

            // Throws rather than returning empty, so the caller must handle the exception when
            // nothing is queued.
            if (!HasQueuedGiftCardPurchase(location, register)) throw new Exception(String.Format("No pending Gift Card(s) purchases for register {0}", register));

            PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardPurchase: Completing queued gift card purchase for location {0}, register {1}", location, register));
            // Request type 10 with action type 00 marks a gift card purchase. This list is a
            // snapshot, so later queue changes do not affect this loop.
            List<QueuedTransaction> giftcards = GetQueuedTransactions(location, register, "10", "00");

            #region Send athorizations
            List<ExpandoObject> results = new List<ExpandoObject>();
            List<string> renderInstructions = new List<string>();

            // Every queued card is sent even after an earlier one fails, so the outcome of each
            // card is known before choosing between acknowledging and reversing.
            foreach (QueuedTransaction giftcard in giftcards)
            {
                // Deserialize original request
                XmlDocument request = new XmlDocument { XmlResolver = null, InnerXml = giftcard.TransactionXml };
                ((XmlElement)request.ChildNodes[0])["REQ_TRANS_ID"].InnerText = requestTransId;

                // Send authorization request
                TCPClientReq client = new TCPClientReq();
                // Each card gets its own client and its own round trip to the host. The stored XML
                // keeps its original fields, and only REQ_TRANS_ID is replaced with the caller's
                // id.
                client.ProcessMessage(request.InnerXml, false, false);

                // Each result starts as failed with an empty TransId. A card that fails keeps
                // these values, and the reversal loop skips it.
                dynamic result = new ExpandoObject();
                result.CardNumber = giftcard.CardNumber;
                result.Result = false;
                result.TransId = String.Empty;

                if (client.Success)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardPurchase: Gift Card {0} processed for location {1}, register {2}", giftcard.CardNumber, location, register));

                    result.Result = true;
                    // The host transaction id is read from the client's request list after
                    // processing. It is the id later used to acknowledge or reverse this card.
                    result.TransId = client.m_Request[0].payl_trans_id;

                    // Receipt text is collected only for cards that succeeded, in queue order.
                    renderInstructions.Add(client.m_Response[0].recpt_customer);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardPurchase: Gift Card {0} failed for location {1}, register {2}", giftcard.CardNumber, location, register));
                    result.Result = false;
                }

                results.Add(result);
            }
            #endregion

            #region Check final results
            // One failed card is enough to reject the whole batch, so either every card is
            // acknowledged or every authorized card is reversed.
            bool hasError = results.Cast<dynamic>().Where(x => !x.Result).ToList().Count > 0;
            if (!hasError)
            {
                // Acknowledge each authorization
                foreach (dynamic result in results.Cast<dynamic>())
                {
                    // Acknowledges each authorization with action type 40, keyed by the host
                    // transaction id. The id is escaped because it is placed directly into XML.
                    String xml = "<TRANS><ACTION_TYPE>40</ACTION_TYPE><REQ_TRANS_ID>" + SecurityElement.Escape(result.TransId) + "</REQ_TRANS_ID></TRANS>";

                    TCPClientReq client = new TCPClientReq();
                    client.ProcessMessage(xml, false, false);

                    // An acknowledgement failure is only logged. It does not stop the remaining
                    // acknowledgements or the clearing of the queue.
                    if (client.Success)
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardPurchase: Gift Card {0} ACKed for location {1}, register {2}", result.CardNumber, location, register));
                    }
                    else
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardPurchase: Gift Card {0} ACK failed for location {1}, register {2}", result.CardNumber, location, register));
                    }
                }
            }
            else
            {
                // Back out all authorized gift cards
                foreach (dynamic result in results.Cast<dynamic>().Where(x => x.Result))
                {
                    // Attempt to reverse all authorized gift cards
                    String xml = "<TRANS><REQUEST_TYPE>10</REQUEST_TYPE><ACTION_TYPE>73</ACTION_TYPE><CARD_NO>" + SecurityElement.Escape(result.CardNumber) + "</CARD_NO><LOCATION>" + SecurityElement.Escape(location) + "</LOCATION><PROVIDER>RALNEFEN</PROVIDER><REGISTER>" + SecurityElement.Escape(register) + "</REGISTER><REQ_TRANS_ID>" + SecurityElement.Escape(result.TransId) + "</REQ_TRANS_ID></TRANS>";

                    // Reversals use action type 73 and are sent only for cards that were
                    // authorized. Their outcome is not checked, and the exception below is thrown
                    // in every case.
                    TCPClientReq client = new TCPClientReq();
                    client.ProcessMessage(xml, false, false);
                }

                // The message lists every card in the batch, not only the failed ones. Because
                // this path throws before the queue is cleared, the queued purchases stay in
                // place.
                throw new Exception(String.Format("Gift Card purchase failed.  An error was encountered processing Gift Card(s) {0}", String.Join(", ", results.Cast<dynamic>().Select(x => x.CardNumber))));
            }

            // Clear all queued transactions
            RemoveAllQueuedTransactions(location, register);
            #endregion

            // Only the success path reaches this line, because the failure path has already
            // thrown. With two receipts the result is "A\r\n\r\n\r\nB": three line breaks between
            // each pair.
            return !hasError ? String.Join("\r\n\r\n\r\n", renderInstructions) : String.Empty;
        }

        /// <summary>
        /// Completes previously queued gift card redemption
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        internal static void CompleteQueuedGiftCardRedemption(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            PayLLogger.WriteLog(PayLLogger.LogType.INFO, String.Format("TransactionQueueController.CompleteQueuedGiftCardRedemption: Completing queued gift card redemption for location {0}, register {1}", location, register));
            // Completing a redemption sends nothing to the host. It only empties the register's
            // queue, including any other entries it holds.
            RemoveAllQueuedTransactions(location, register);
        }

        /// <summary>
        /// Get the queued gift card purchases from PayL for a specific location, register
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <returns>POS Request Info</returns>
        internal static GiftCardPurchase GetQueuedGiftCardPurchases(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            Logger.WriteDebugLog(String.Format("TransactionQueueController.GetPendingGiftCardPurchases: Query pending gift card purchase for location {0}, register {1}", location, register));

            GiftCardPurchase response = new GiftCardPurchase();
            // Each queued purchase becomes one GiftCard carrying its amount and card number. When
            // nothing is queued, the GiftCards list is empty rather than null.
            List<QueuedTransaction> transactions = GetQueuedTransactions(location, register, "10", "00");

            foreach (QueuedTransaction transaction in transactions)
            {
                response.AddGiftCard(new GiftCard { Amount = transaction.Amount, CardNumber = transaction.CardNumber });
            }

            return response;
        }

        /// <summary>
        /// Get the queued gift card redemption from PayL for a specific location, register
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <returns>POS Request Info</returns>
        internal static GiftCard GetQueuedGiftCardRedemption(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            Logger.WriteDebugLog(String.Format("TransactionQueueController.GetPendingGiftCardRedemption: Query pending gift card redemption for location {0}, register {1}", location, register));

            GiftCard response = new GiftCard();
            List<QueuedTransaction> transactions = GetQueuedTransactions(location, register, "10", "10");

            // Returns null when no redemption is queued. Only the first entry is read, because
            // CanQueueTransaction allows a redemption only into an empty register queue.
            if (transactions.Count == 0) return null;

            response.Amount = transactions[0].Amount;
            response.CardNumber = transactions[0].CardNumber;

            return response;
        }

        /// <summary>
        /// Returns a queued transaction by card number
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <param name="cardNumber">PayL card number requested</param>
        /// <returns>The queued transaction, or null when none matches</returns>
        internal static QueuedTransaction GetQueuedTransactionByCardNumber(string location, string register, string cardNumber)
        {
            location = location.ToUpper();
            register = register.ToUpper();
            cardNumber = cardNumber.ToUpper();

            // Returns null when the location or register has never been queued. The card number is
            // upper-cased and trimmed, but stored card numbers are compared exactly as they were
            // queued.
            if (!_queue.ContainsKey(location.ToUpper()) || !_queue[location].ContainsKey(register.ToUpper())) return null;

            return _queue[location.ToUpper()][register.ToUpper()].FirstOrDefault(x => x.CardNumber.Equals(cardNumber.Trim()));
        }

        /// <summary>
        /// Looks for and returns whether a location, register has a queued gift card(s) purchase
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <returns>Boolean value indicating whether a location, register has a queued gift card(s) purchase</returns>
        internal static bool HasQueuedGiftCardPurchase(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            // True only when at least one entry with request type 10 and action type 00 exists for
            // this register.
            return GetQueuedGiftCardPurchases(location.ToUpper(), register.ToUpper()).GiftCards.Count > 0;
        }

        /// <summary>
        /// Looks for and returns whether a location, register has a queued gift card redemption
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <returns>Boolean value indicating whether a location, register has a queued gift card redemption</returns>
        internal static bool HasQueuedGiftCardRedemption(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            // True when GetQueuedGiftCardRedemption finds an entry with request type 10 and action
            // type 10.
            return GetQueuedGiftCardRedemption(location.ToUpper(), register.ToUpper()) != null;
        }

        /// <summary>
        /// Adds a transaction to the queue
        /// </summary>
        /// <param name="transaction">Object holding transaction information</param>
        /// <returns>Boolean value indicating success</returns>
        internal static bool AddTransaction(QueuedTransaction transaction)
        {
            // The location and register buckets are created before validation. A rejected
            // transaction can therefore leave an empty list behind, which the Has and Get methods
            // treat the same as no queue.
            if (!_queue.ContainsKey(transaction.LocationId.ToUpper()))
            {
                _queue.Add(transaction.LocationId.ToUpper(), new Dictionary<string, BindingList<QueuedTransaction>>());
            }

            if (!_queue[transaction.LocationId.ToUpper()].ContainsKey(transaction.RegisterId.ToUpper()))
            {
                _queue[transaction.LocationId.ToUpper()].Add(transaction.RegisterId.ToUpper(), new BindingList<QueuedTransaction>());
            }

            // In the shown paths CanQueueTransaction either returns true or throws. A rejected
            // transaction therefore reaches the caller as an exception, not as a false result.
            if (!CanQueueTransaction(transaction)) return false;

            _queue[transaction.LocationId.ToUpper()][transaction.RegisterId.ToUpper()].Add(transaction);
            return true;
        }

        /// <summary>
        /// Get the list of queued transactions for a specifc location, register
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <param name="requestType">PayL Request Type of the queued transaction</param>
        /// <param name="actionType">PayL Action Type of the queued transaction</param>
        /// <returns>List of queued transactions</returns>
        internal static List<QueuedTransaction> GetQueuedTransactions(string location, string register, string requestType, string actionType)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            if (!HasQueuedTransactionsForLocationRegister(location, register)) return new List<QueuedTransaction>();

            // Filtering is by exact string match on request type and action type, so "10" and "
            // 10" are different values.
            return _queue[location.ToUpper()][register.ToUpper()].Where(x => x.RequestType == requestType && x.ActionType == actionType).ToList();
        }

        /// <summary>
        /// Looks for and returns whether a location, register combination has queued transactions
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        /// <returns>Boolean value indicating whether a location, register combination has queued transactions</returns>
        internal static bool HasQueuedTransactionsForLocationRegister(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            // An existing register bucket with zero entries counts as having no queued
            // transactions.
            return (_queue.ContainsKey(location.ToUpper()) && _queue[location.ToUpper()].ContainsKey(register) && _queue[location.ToUpper()][register.ToUpper()].Count > 0);
        }

        /// <summary>
        /// Removes all queued transactions for a specific location, register combination
        /// </summary>
        /// <param name="location">POS Location ID</param>
        /// <param name="register">POS Register ID</param>
        internal static void RemoveAllQueuedTransactions(string location, string register)
        {
            location = location.ToUpper();
            register = register.ToUpper();

            // Clears every entry for the register, whatever its type. The empty bucket stays in
            // the dictionary.
            if (HasQueuedTransactionsForLocationRegister(location, register)) _queue[location.ToUpper()][register.ToUpper()].Clear();
        }

        /// <summary>
        /// Removes a queued transaction
        /// </summary>
        /// <param name="transaction">An object with transaction information queued</param>
        internal static void RemoveTransaction(QueuedTransaction transaction)
        {
            if (!_queue.ContainsKey(transaction.LocationId.ToUpper())) return;
            if (!_queue[transaction.LocationId.ToUpper()].ContainsKey(transaction.RegisterId.ToUpper())) return;

            // Matches on request type, amount and card number, but not on action type. Only the
            // first matching entry is removed.
            QueuedTransaction queue = _queue[transaction.LocationId.ToUpper()][transaction.RegisterId.ToUpper()].FirstOrDefault(x => x.RequestType == transaction.RequestType && x.Amount == transaction.Amount && x.CardNumber == transaction.CardNumber);
            if (queue != null)
            {
                _queue[transaction.LocationId.ToUpper()][transaction.RegisterId.ToUpper()].Remove(queue);
                queue = null;
            }
        }

        /// <summary>
        /// Process whether a transaction can be queued
        /// </summary>
        /// <param name="transaction">An object with transaction information queued</param>
        /// <returns>Boolean value indicating whether the transaction can be queued</returns>
        private static bool CanQueueTransaction(QueuedTransaction transaction)
        {
            // Both request type and action type must be present. Null, empty or whitespace values
            // throw before any queue rules are checked.
            if (String.IsNullOrWhiteSpace(transaction.RequestType) || String.IsNullOrWhiteSpace(transaction.ActionType)) throw new Exception("Location ID and Register ID are required");

            switch (transaction.RequestType)
            {
                case "10": // Gift cards
                    switch (transaction.ActionType)
                    {
                        case "00": // Gift Card Purchase
                            // A purchase is allowed when the queue is empty or holds only
                            // purchases, so several cards can be bought in one batch.
                            List<QueuedTransaction> existingQueued = _queue[transaction.LocationId.ToUpper()][transaction.RegisterId.ToUpper()].Where(x => x.RequestType != transaction.RequestType || x.ActionType != transaction.ActionType).ToList();

                            // Only gift card purchases can be queued together
                            if (existingQueued.Count > 0) throw new NotImplementedException("Gift Card Purchase cannot be queued with existing transactions");
                            break;
                        case "10": // Gift Card Redemption
                            // A redemption needs an empty queue, so at most one redemption is ever
                            // queued per register.
                            List<QueuedTransaction> existingTransactions = _queue[transaction.LocationId.ToUpper()][transaction.RegisterId.ToUpper()].ToList();

                            // No other transaction may already be queued
                            if (existingTransactions.Count > 0) throw new NotImplementedException("Gift Card Redemption cannot be queued as one or more existing transactions are already queued");
                            break;
                    }
                    // Under request type 10, action types other than 00 and 10 pass through
                    // without any queue check.
                    break;
                // Any request type other than 10 is rejected with an exception.
                default:
                    throw new NotImplementedException("Transaction Type is not supported");
            }

            return true;
        }

        /// <summary>
        /// Holds an in-memory list of queued POS transactions
        /// The first key is POS Location ID
        /// The second key is a POS Register ID
        /// The value is a list of Queued Transactions
        /// </summary>
        private static Dictionary<String, Dictionary<String, BindingList<QueuedTransaction>>> _queue = new Dictionary<String, Dictionary<String, BindingList<QueuedTransaction>>>();
    }
}
