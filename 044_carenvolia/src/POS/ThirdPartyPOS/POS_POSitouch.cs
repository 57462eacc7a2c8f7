namespace ca.renvolia.POS.ThirdPartyPOS
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using System.Xml;


    // ReSharper disable once InconsistentNaming
    internal class POS_POSitouch : AbstractPOS, IPOS
    {
        #region "Structures/Constants"

        // ReSharper disable once InconsistentNaming
        private const string __CARDMASK_AMEX = "374245xxxxxx0001";
        /// <summary>
        /// Each mask is a sixteen-character template used in two places. GetPositouchCardNumber
        /// borrows the first six characters when the supplied number has no all-digit prefix, and
        /// GetCardTypeByCardPrefix maps a stored number back to a card type by those same six
        /// characters. Changing a mask therefore changes both what is sent and how numbers already
        /// on a check are classified. Two masks sharing a prefix would make the later one
        /// unreachable in GetCardTypeByCardPrefix's first-match order.
        /// </summary>
        private const string __CARDMASK_DEBIT = "123456xxxxxx0001";
        private const string __CARDMASK_DINERS = "365555xxxxxx0001";
        private const string __CARDMASK_DISCOVER = "651000xxxxxx0001";
        // Not the debit prefix: GetCardTypeByCardPrefix tells a stored gift authorization from a debit one by it.
        private const string __CARDMASK_GIFT = "999999xxxxxx0001";
        private const string __CARDMASK_JCB = "353000xxxxxx0001";
        private const string __CARDMASK_MASTERCARD = "541333xxxxxx0001";
        private const string __CARDMASK_VISA = "476173xxxxxx0001";
        /// <summary>
        /// Prefix for cash placeholder entries: GetPositouchCardNumber selects it for card type
        /// "CASH", and GetCardTypeByCardPrefix tests it last before falling back to Visa.
        /// </summary>
        private const string __CARDMASK_CASH = "000000xxxxxx0001";

        /// <summary>
        /// Card type codes sent as text in CardPayment.CardType when CloseTableIfPaidInFull posts
        /// card tenders. GetCardTypeByCardPrefix is the only producer of these values in this
        /// class. CardPayment.GetXmlData compares against the gift code to decide whether the debit
        /// fields are written.
        /// </summary>
        private const int __CARDTYPE_AMEX = 3;
        private const int __CARDTYPE_DEBIT = 0;
        private const int __CARDTYPE_MASTERCARD = 2;
        private const int __CARDTYPE_VISA = 1;
        private const int __CARDTYPE_DINERS = 4;
        private const int __CARDTYPE_DISCOVER = 6;
        private const int __CARDTYPE_JCB = 7;
        private const int __CARDTYPE_GIFT = 9;
        /// <summary>
        /// Equal to __CARDTYPE_GIFT, so a blank card number or a cash-prefix number produces the
        /// same CardType string as a gift card, and CardPayment leaves out DebitCard and
        /// DebitProcessing for both.
        /// </summary>
        private const int __CARDTYPE_CASH = 9;

        /// <summary>
        /// Shared base of the two outgoing request kinds, so SendRequestToPOS can stamp the id on
        /// whichever one POSRequestToNativeFormat returned without knowing the concrete type.
        /// </summary>
        public abstract class POSitouchRequest
        {
            /// <summary>
            /// Set from GetRequestId after construction. Zero-padded to six digits, it forms the
            /// request and query-response file names and is written into ResponseFileName for
            /// open-check queries. As text, it also becomes the reference number that order-update
            /// replies are matched on.
            /// </summary>
            public int ResponseFileId;
        }

        /// <summary>
        /// Parsed reply to an open-checks query. The scalar fields keep the raw element text, and
        /// every Check element becomes one Check object in Checks, in document order.
        /// </summary>
        public class POSitouchOpenCheckQueryResponse
        {
            // ReSharper disable once CollectionNeverQueried.Global
            public List<Check> Checks = new List<Check>();
            public string StoreNumber = string.Empty;
            public string BusinessDate = string.Empty;
            public string TransactionDate = string.Empty;
            public string TransactionTime = string.Empty;
            public string FileTime = string.Empty;
            public string PeriodicOpenChecks = string.Empty;

            internal string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            public POSitouchOpenCheckQueryResponse()
            {
            } // Default constructor

            /// <summary>
            /// Parsing runs inside the constructor through the Xml setter, so malformed input gives
            /// an object with empty strings and no checks instead of an exception.
            /// ParseCheckQueryResponse then sees no checks and reports its not-found error.
            /// </summary>
            public POSitouchOpenCheckQueryResponse(string xmlData)
                : this()
            {
                Xml = xmlData;
            } // constructor

            public static POSitouchOpenCheckQueryResponse ParseResponse(string xmlResponse)
            {
                return new POSitouchOpenCheckQueryResponse { Xml = xmlResponse };
            }

            private string GetXml()
            {
                return string.Empty;
            }

            /// <summary>
            /// Walks only the children of the document's first node, so the root element has to be
            /// the first node of the text. A leading XML declaration or comment would leave every
            /// field at its default. An exception partway through keeps whatever fields and checks
            /// were already filled.
            /// </summary>
            private void LoadXml(string value)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = value;

                    if (xmlDoc.ChildNodes.Count > 0)
                    {
                        foreach (var n in xmlDoc.ChildNodes[0].ChildNodes)
                        {
                            // ReSharper disable once PossibleInvalidCastException
                            var node = (XmlNode)n;

                            // Names are upper-cased before matching, so StoreNumber, STORENUMBER
                            // and storenumber all fill the same field. Unknown elements are
                            // skipped, and a repeated scalar element keeps the last value seen.
                            switch (node.Name.ToUpper())
                            {
                                case "STORENUMBER":
                                    StoreNumber = node.InnerText;
                                    break;
                                case "BUSINESSDATE":
                                    BusinessDate = node.InnerText;
                                    break;
                                case "TRANSACTIONDATE":
                                    TransactionDate = node.InnerText;
                                    break;
                                case "TRANSACTIONTIME":
                                    TransactionTime = node.InnerText;
                                    break;
                                case "FILETIME":
                                    FileTime = node.InnerText;
                                    break;
                                case "PERIODICOPENCHECKS":
                                    PeriodicOpenChecks = node.InnerText;
                                    break;
                                case "CHECK":
                                    // The whole Check element is handed over so Check can parse
                                    // its own header, items and authorizations. Two Check elements
                                    // with the same number are both kept.
                                    Check c = new Check { Xml = node.OuterXml };
                                    Checks.Add(c);
                                    break;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        } // class POSitouchCheckResponse

        /// <summary>
        /// Open-checks query written to the request folder. Each of the four selectors is emitted
        /// only when it is not blank, so a null or whitespace value from the caller drops that
        /// element from the request.
        /// </summary>
        public class POSitouchOpenCheckQueryRequest : POSitouchRequest
        {
            /// <summary>
            /// The "0" defaults are sent as literal values unless replaced.
            /// POSRequestToNativeFormat overwrites CheckNumber, ServerNumber and TableNumber from
            /// the generic request. CloseTableIfPaidInFull sets only the server and check, leaving
            /// TableNumber as "0".
            /// </summary>
            internal string CheckNumber = "0";

            /// <summary>
            /// Requesting server number
            /// </summary>
            internal string ServerNumber = "0";

            internal string TableNumber = "0";
            internal string ServerMagCard = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "OpenChecksRequest";

            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            /// <summary>
            /// Builds a new document on every read of Xml, with elements in the order
            /// ResponseFileName, CheckNumber, ServerNumber, ServerMagCard, TableNumber. The request
            /// is a single root element without an XML declaration.
            /// </summary>
            private string GetXml()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("ResponseFileName"));
                // Example: ResponseFileId 42 is written as "000042", the same padded text
                // SendRequestToPOS uses for REQ_000042.XML and OC000042.XML. PadLeft never
                // truncates, so an id of 1234567 stays seven digits.
                rootNode["ResponseFileName"].InnerText = ResponseFileId.ToString().PadLeft(6, '0');

                if (!string.IsNullOrWhiteSpace(CheckNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(ServerNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = ServerNumber;
                }

                if (!string.IsNullOrWhiteSpace(ServerMagCard))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ServerMagCard")).InnerText = ServerMagCard;
                }

                if (!string.IsNullOrWhiteSpace(TableNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = TableNumber;
                }

                return xmlDoc.OuterXml;
            } // GetXml


            private void LoadXml(string value)
            {
            } // LoadXml
        } // class POSitouchCheckRequest

        /// <summary>
        /// Order-update request: an Orders root holding exactly one UpdateOrder element, whose own
        /// Xml decides which sections appear.
        /// </summary>
        public class POSitouchOrderUpdateRequest : POSitouchRequest
        {
            public UpdateOrder UpdateOrder = new UpdateOrder();
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "Orders";

            internal string Xml
            {
                get
                {
                    return GetXml();
                }
                set
                {
                    LoadXml(value);
                }
            }

            private string GetXml()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                xmlDoc[__XMLROOTNODENAME].InnerXml += UpdateOrder.Xml;
                return xmlDoc.OuterXml;
            } // GetXml


            private void LoadXml(string value)
            {
            } // LoadXml
        } // class POSitouchCheckRequest

        public class POSitouchOrderUpdateResponse
        {
            // ReSharper disable once CollectionNeverQueried.Global
            public List<Check> Checks = new List<Check>();
            public string StoreNumber = string.Empty;
            public string BusinessDate = string.Empty;
            public OrderConfirmation OrderConfirmation = new OrderConfirmation();
            public string TransactionDate = string.Empty;
            public string TransactionTime = string.Empty;
            public string FileTime = string.Empty;
            public string PeriodicOpenChecks = string.Empty;


            internal string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            public POSitouchOrderUpdateResponse()
            {
            } // Default constructor

            public POSitouchOrderUpdateResponse(string xmlData)
                : this()
            {
                Xml = xmlData;
            } // constructor

            public static POSitouchOpenCheckQueryResponse ParseResponse(string xmlResponse)
            {
                return new POSitouchOpenCheckQueryResponse { Xml = xmlResponse };
            }

            private string GetXml()
            {
                return string.Empty;
            }

            private void LoadXml(string value)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = value;
                }
                catch (Exception)
                {
                }
            }
        } // class POSitouchCheckResponse

        /// <summary>
        /// Reply to an order update, as read by DropXmlFileForResponse and
        /// ParseCheckPaymentResponse. Only its Transaction child is parsed, and ResponseText turns
        /// Transaction.ResponseCode into a fixed message.
        /// </summary>
        public class OrderConfirmation
        {
            /// <summary>
            /// Stays null until Transaction is read or assigned. Reading ResponseText also goes
            /// through the getter, so afterwards GetXmlData includes a Transaction element even if
            /// none was parsed.
            /// </summary>
            private Transaction _transaction;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "OrderConfirmation";

            public Transaction Transaction
            {
                get
                {
                    if (_transaction == null)
                    {
                        _transaction = new Transaction();
                    }
                    return _transaction;
                }
                set
                {
                    _transaction = value;
                }
            }

            public string ResponseText
            {
                get
                {
                    return GetResponseText();
                }
            }

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            public OrderConfirmation()
            {
            } // Default constructor

            /// <summary>
            /// Parses in one step; ParseCheckPaymentResponse and DropXmlFileForResponse use it to
            /// turn a reply string straight into a confirmation.
            /// </summary>
            public OrderConfirmation(string xmlData)
                : this()
            {
                Xml = xmlData;
            } // constructor

            /// <summary>
            /// Codes 1 to 47 each have a fixed message. Code 0, the -1 left when no ResponseCode
            /// was read, and anything above 47 all return the default text. Both callers in this
            /// class ask for the text only after seeing a non-zero code.
            /// </summary>
            private string GetResponseText()
            {
                switch (Transaction.ResponseCode)
                {
                    case 1:
                        return "Table is busy";
                    case 2:
                        return "Could not delete items from check";
                    case 3:
                        return "Check # not found";
                    case 4:
                        return "Invalid table number";
                    case 5:
                        return "Invalid server number";
                    case 6:
                        return "Item not in food cost";
                    case 7:
                        return "Currently not implemented";
                    case 8:
                        return "Master Item not in food cost";
                    case 9:
                        return "Item, Master Item, or ScreenCell Item not found or not in stock";
                    case 10:
                        return "Currently not implemented";
                    case 11:
                        return "Currently not implemented";
                    case 12:
                        return "Payment Type is invalid";
                    case 13:
                        return "Invalid check # in CheckNumber tag - cancel check";
                    case 14:
                        return "Invalid check # in CheckNumber tag - resubmit check";
                    case 15:
                        return "Key not allowed";
                    case 16:
                        return "Card is not valid";
                    case 17:
                        return "Check amount is not equal to total of all payment amounts";
                    case 18:
                        return "Currently not implemented";
                    case 19:
                        return "Currently not implemented";
                    case 20:
                        return "Store Number not validated";
                    case 21:
                        return "XML file is malformed. Cannot load";
                    case 22:
                        return "XML file is missing a root element";
                    case 23:
                        return "XML file root element does not contain a child element";
                    case 24:
                        return "XML file root element child has no name";
                    case 25:
                        return "XML file root element child is not called Orders";
                    case 26:
                        return "XML file Orders tag has no tags in it";
                    case 27:
                        return "Cannot process <PayWithClubAccount>";
                    case 28:
                        return "Cannot process <PayWithClubAccount> - not a single payment";
                    case 29:
                        return "Cannot process <PayWithClubAccount> - no payment type in backoffice setup";
                    case 30:
                        return "Cannot print and pay - check has been separated";
                    case 31:
                        return "EnforcePartyCount set and Number In Party beverages do not match";
                    case 32:
                        return "Table # cannot be transferred to table # in NewTableNumber tag";
                    case 33:
                        return "Applied Gratuity number not a valid number";
                    case 34:
                        return "Applied Gratuity Amount not valid for this gratuity type";
                    case 35:
                        return "Cannot pay - unactivated gift cards";
                    case 36:
                        return "Delete Serial Number not found in items on check";
                    case 37:
                        return "Item of Delete Serial Number could not be deleted from check";
                    case 38:
                        return "Unused";
                    case 39:
                        return "Unused";
                    case 40:
                        return "Delete Serial Number X not found in items on check";
                    case 41:
                        return "Item of Delete Serial Number X could not be deleted from check";
                    case 42:
                        return "Comp Serial Number X not found in items on check";
                    case 43:
                        return "Coupon Serial Number(s) X not found in items on check";
                    case 44:
                        return "Coupon Serial Number(s) X is marked deleted on check";
                    case 45:
                        return "Coupon Serial Number(s) X is not a major item on check";
                    case 46:
                        return "CouponItem X is not a coupon";
                    case 47:
                        return "ScreenCell Item (X,Y) not main item";
                    default:
                        return "Unknow Error Code";
                }
            }

            /// <summary>
            /// A Transaction element is written only if one was created or assigned; otherwise the
            /// result is an empty OrderConfirmation element.
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                if (_transaction != null)
                {
                    rootNode.InnerXml += Transaction.Xml;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// OrderConfirmation must be the document's root element, because lookup by name covers
            /// only the document's direct children. A reply wrapped in another element leaves
            /// Transaction untouched and ResponseCode at -1. Malformed text is swallowed the same
            /// way.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode oc = xmlDoc[__XMLROOTNODENAME];

                    if (oc == null)
                    {
                        return;
                    }

                    if (oc["Transaction"] != null)
                    {
                        // The whole Transaction element is passed on because
                        // Transaction.LoadXmlData finds its own root by name.
                        Transaction.Xml = oc["Transaction"].OuterXml;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Result block of an order confirmation. It holds the check amounts, the echoed
        /// CheckNumber and ReferenceNumber that DropXmlFileForResponse uses to recognise the reply
        /// to a given update, and the numeric result.
        /// </summary>
        public class Transaction
        {
            public decimal CheckDiscount;
            public decimal CheckGratuity;
            public string CheckNumber = string.Empty;
            public decimal CheckServiceCharge;
            public decimal CheckSubTotal;
            public decimal CheckTax1;
            public decimal CheckTax2;
            public decimal CheckTax3;
            public decimal CheckTax4;
            /// <summary>
            /// -1 means no ResponseCode element was read. CloseTableIfPaidInFull and
            /// ParseCheckPaymentResponse treat 0 as success and every other value, -1 included, as
            /// failure.
            /// </summary>
            public int ResponseCode = -1;
            public string ReferenceNumber = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "Transaction";

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            /// <summary>
            /// Writes only positive amounts, non-blank strings and result codes above zero, so a
            /// fresh Transaction serializes to an empty element. Amounts use "F" with the invariant
            /// culture, so 12.5 becomes "12.50".
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                if (CheckDiscount > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckDiscount")).InnerText = CheckDiscount.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckGratuity > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckGratuity")).InnerText = CheckGratuity.ToString("F", CultureInfo.InvariantCulture);
                }

                if (!string.IsNullOrWhiteSpace(CheckNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = CheckNumber;
                }

                if (CheckServiceCharge > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckServiceCharge")).InnerText = CheckServiceCharge.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckSubTotal > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckSubTotal")).InnerText = CheckSubTotal.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax1 > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckTax1")).InnerText = CheckTax1.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax2 > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckTax2")).InnerText = CheckTax2.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax3 > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckTax3")).InnerText = CheckTax3.ToString("F", CultureInfo.InvariantCulture);
                }

                if (CheckTax4 > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckTax4")).InnerText = CheckTax4.ToString("F", CultureInfo.InvariantCulture);
                }

                if (ResponseCode > 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ResponseCode")).InnerText = ResponseCode.ToString();
                }

                if (!string.IsNullOrWhiteSpace(ReferenceNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = ReferenceNumber;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// A missing element keeps the field's current value. A present but unparsable numeric
            /// element sets the field to 0, since TryParse zeroes its output on failure. These
            /// decimal parses pass no culture, so they follow the current thread culture for
            /// separators.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode oc = xmlDoc[__XMLROOTNODENAME];

                    if (oc == null)
                    {
                        return;
                    }

                    if (oc["CheckDiscount"] != null)
                    {
                        decimal.TryParse(oc["CheckDiscount"].InnerText, out CheckDiscount);
                    }
                    if (oc["CheckGratuity"] != null)
                    {
                        decimal.TryParse(oc["CheckGratuity"].InnerText, out CheckGratuity);
                    }
                    if (oc["CheckNumber"] != null)
                    {
                        // Kept as raw text. DropXmlFileForResponse compares it by exact string
                        // equality with the check number it sent, so "42" and "042" do not match.
                        CheckNumber = oc["CheckNumber"].InnerText;
                    }
                    if (oc["CheckServiceCharge"] != null)
                    {
                        decimal.TryParse(oc["CheckServiceCharge"].InnerText, out CheckServiceCharge);
                    }
                    if (oc["CheckSubTotal"] != null)
                    {
                        decimal.TryParse(oc["CheckSubTotal"].InnerText, out CheckSubTotal);
                    }
                    if (oc["CheckTax1"] != null)
                    {
                        decimal.TryParse(oc["CheckTax1"].InnerText, out CheckTax1);
                    }
                    if (oc["CheckTax2"] != null)
                    {
                        decimal.TryParse(oc["CheckTax2"].InnerText, out CheckTax2);
                    }
                    if (oc["CheckTax3"] != null)
                    {
                        decimal.TryParse(oc["CheckTax3"].InnerText, out CheckTax3);
                    }
                    if (oc["CheckTax4"] != null)
                    {
                        decimal.TryParse(oc["CheckTax4"].InnerText, out CheckTax4);
                    }
                    if (oc["ReferenceNumber"] != null)
                    {
                        ReferenceNumber = oc["ReferenceNumber"].InnerText;
                    }
                    if (oc["ResponseCode"] != null)
                    {
                        int.TryParse(oc["ResponseCode"].InnerText, out ResponseCode);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One open check from a query reply: header, item lines and card authorizations.
        /// PaidInFull compares the authorizations against the header totals each time it is read.
        /// CloseTableIfPaidInFull and ParseCheckQueryResponse use it to decide which checks are
        /// still open.
        /// </summary>
        public class Check
        {

            public CheckHeader CheckHeader = new CheckHeader();
            public List<CreditCardAuth> CreditCardAuthorizations = new List<CreditCardAuth>();
            public List<ItemDetail> Items = new List<ItemDetail>();
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "Check";

            public bool PaidInFull
            {
                get { return GetCheckIsPaidInFull(); }
            }

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            /// <summary>
            /// Without an expected gratuity, the check counts as paid when the authorized amounts
            /// reach CheckTotal. Example: total 50.00 with authorizations of 30.00 and 20.00 gives
            /// 50.00 - 50.00 = 0, which is not above 0, so the check is paid. An empty
            /// authorization list sums to 0, so any positive total is unpaid and a zero total is
            /// paid.
            /// </summary>
            private bool GetCheckIsPaidInFull()
            {
                if (CheckHeader.ExpectedGratuityAmount > 0)
                {
                    decimal authAmount = CreditCardAuthorizations.Sum(x => x.Amount);
                    // With an expected gratuity, both conditions must hold: the amounts reach
                    // CheckTotal, and the amounts plus card gratuities reach CheckTotal plus the
                    // expected gratuity. Example: total 50.00, expected 10.00, one authorization
                    // of 50.00 with gratuity 10.00 gives 50 not below 50 and 60 - 60 = 0, so the
                    // check is paid. With a gratuity of 5.00 the shortfall is 5.00 and the check
                    // stays unpaid.
                    decimal tipAmount = CreditCardAuthorizations.Sum(x => x.Amount + x.Gratuity);

                    return ! ((authAmount < CheckHeader.CheckTotal) ||
                            (CheckHeader.CheckTotal + CheckHeader.ExpectedGratuityAmount - tipAmount > 0));
                }
                else
                {
                    decimal authAmount = CreditCardAuthorizations.Sum(x => x.Amount);

                    return ! (CheckHeader.CheckTotal - authAmount > 0);
                }
            }

            /// <summary>
            /// Writes the header followed by the items. CreditCardAuthorizations are not written,
            /// so a Check inside an UpdateOrder carries only the header fields and items that were
            /// set.
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.InnerXml += CheckHeader.Xml;

                // ReSharper disable once InvertIf
                if (Items.Count > 0)
                {
                    foreach (ItemDetail item in Items)
                    {
                        rootNode.InnerXml += item.Xml;
                    }
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Collects only direct children named exactly ItemDetail or CreditCardAuth, with
            /// case-sensitive names, and appends them to the existing lists, so loading into the
            /// same object twice duplicates entries. A missing CheckHeader leaves the default
            /// header with an empty check number.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["CheckHeader"] != null)
                    {
                        CheckHeader.Xml = c["CheckHeader"].OuterXml;
                    }

                    foreach (XmlNode n in c.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("ItemDetail")))
                    {
                        // ReSharper disable once PossibleNullReferenceException
                        ItemDetail id = new ItemDetail { Xml = n.OuterXml };
                        Items.Add(id);
                    }

                    foreach (XmlNode n in c.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("CreditCardAuth")))
                    {
                        CreditCardAuth a = new CreditCardAuth { Xml = n.OuterXml };
                        CreditCardAuthorizations.Add(a);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Header of a check. Most fields are kept as raw text; CheckTotal, the taxes and
        /// ExpectedGratuityAmount are parsed to decimals because GetCheckIsPaidInFull and
        /// ParseCheckQueryResponse compute with them.
        /// </summary>
        public class CheckHeader
        {
            public string CheckNumber = string.Empty;
            public string CheckOpenDate = string.Empty;
            public string CheckOpenTime = string.Empty;
            public string CheckPrintTime = string.Empty;
            /// <summary>
            /// When above zero, GetCheckIsPaidInFull requires card gratuities to cover it, and
            /// ParseCheckQueryResponse reports any uncovered part as a mandatory tip.
            /// </summary>
            public decimal ExpectedGratuityAmount;
            public int GratuityNumber = 0;
            public string TerminalNumber = string.Empty;
            public string TerminalName = string.Empty;
            public string TableNumber = string.Empty;
            public string CostCenter = string.Empty;
            public string CostCenterName = string.Empty;
            public string StationNumber = string.Empty;
            public string MenuNumber = string.Empty;
            public string ServerNumber = string.Empty;
            public string ServerName = string.Empty;
            public string UserType = string.Empty;
            public string UserTypeNumber = string.Empty;
            public decimal CheckTotal = 0;
            public decimal Tax1 = 0;
            public decimal Tax2 = 0;
            public decimal Tax3 = 0;
            public decimal TaxTotal = 0;
            public string ServerCheckNumber = string.Empty;
            public string NumberInParty = string.Empty;
            public string OpenAtTerminal = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "CheckHeader";

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            /// <summary>
            /// Writes non-blank strings and non-zero totals only. ExpectedGratuityAmount,
            /// GratuityNumber and Tax3 are read by LoadXmlData but not written, so they do not
            /// survive a write followed by a read.
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                if (!string.IsNullOrWhiteSpace(CheckNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(CheckOpenDate))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckOpenDate")).InnerText = CheckOpenDate;
                }

                if (!string.IsNullOrWhiteSpace(CheckOpenTime))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckOpenTime")).InnerText = CheckOpenTime;
                }

                if (!string.IsNullOrWhiteSpace(CheckPrintTime))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckPrintTime")).InnerText = CheckPrintTime;
                }

                if (!string.IsNullOrWhiteSpace(TerminalNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("TerminalNumber")).InnerText = TerminalNumber;
                }

                if (!string.IsNullOrWhiteSpace(TerminalName))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("TerminalName")).InnerText = TerminalName;
                }

                if (!string.IsNullOrWhiteSpace(TableNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = TableNumber;
                }

                if (!string.IsNullOrWhiteSpace(CostCenter))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CostCenter")).InnerText = CostCenter;
                }

                if (!string.IsNullOrWhiteSpace(CostCenterName))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CostCenterName")).InnerText = CostCenterName;
                }

                if (!string.IsNullOrWhiteSpace(StationNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("StationNumber")).InnerText = StationNumber;
                }

                if (!string.IsNullOrWhiteSpace(MenuNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("MenuNumber")).InnerText = MenuNumber;
                }

                if (!string.IsNullOrWhiteSpace(ServerNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = ServerNumber;
                }

                if (!string.IsNullOrWhiteSpace(ServerName))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ServerName")).InnerText = ServerName;
                }

                if (!string.IsNullOrWhiteSpace(UserType))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("UserType")).InnerText = UserType;
                }

                if (!string.IsNullOrWhiteSpace(UserTypeNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("UserTypeNumber")).InnerText = UserTypeNumber;
                }

                if (!string.IsNullOrWhiteSpace(ServerCheckNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ServerCheckNumber")).InnerText = ServerCheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(NumberInParty))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("NumberInParty")).InnerText = NumberInParty;
                }

                if (CheckTotal != 0)
                {
                    // These totals are formatted with "F" and no culture, so the decimal separator
                    // follows the current thread culture, while LoadXmlData parses with the
                    // invariant culture.
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckTotal")).InnerText = CheckTotal.ToString("F");
                }

                if (Tax1 != 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("Tax1")).InnerText = Tax1.ToString("F");
                }

                if (Tax2 != 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("Tax2")).InnerText = Tax2.ToString("F");
                }

                if (TaxTotal != 0)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("TaxTotal")).InnerText = TaxTotal.ToString("F");
                }

                if (!string.IsNullOrWhiteSpace(OpenAtTerminal))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("OpenAtTerminal")).InnerText = OpenAtTerminal;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Numbers parse with NumberStyles.Any under the invariant culture, so "1,234.50" reads
            /// as 1234.50 and "(5.00)" as -5.00. An unparsable value sets the field to 0, and a
            /// missing one leaves it unchanged.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["CheckNumber"] != null)
                    {
                        CheckNumber = c["CheckNumber"].InnerText;
                    }
                    if (c["CheckOpenDate"] != null)
                    {
                        CheckOpenDate = c["CheckOpenDate"].InnerText;
                    }
                    if (c["CheckOpenTime"] != null)
                    {
                        CheckOpenTime = c["CheckOpenTime"].InnerText;
                    }
                    if (c["CheckPrintTime"] != null)
                    {
                        CheckPrintTime = c["CheckPrintTime"].InnerText;
                    }
                    if (c["ExpectedGratuityAmount"] != null)
                    {
                        decimal.TryParse(c["ExpectedGratuityAmount"].InnerText, NumberStyles.Any,
                            CultureInfo.InvariantCulture,
                            out ExpectedGratuityAmount);
                    }
                    if (c["GratuityNumber"] != null)
                    {
                        int.TryParse(c["GratuityNumber"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out GratuityNumber);
                    }
                    if (c["TerminalNumber"] != null)
                    {
                        TerminalNumber = c["TerminalNumber"].InnerText;
                    }
                    if (c["TerminalName"] != null)
                    {
                        TerminalName = c["TerminalName"].InnerText;
                    }
                    if (c["TableNumber"] != null)
                    {
                        TableNumber = c["TableNumber"].InnerText;
                    }
                    if (c["CostCenter"] != null)
                    {
                        CostCenter = c["CostCenter"].InnerText;
                    }
                    if (c["CostCenterName"] != null)
                    {
                        CostCenterName = c["CostCenterName"].InnerText;
                    }
                    if (c["StationNumber"] != null)
                    {
                        StationNumber = c["StationNumber"].InnerText;
                    }
                    if (c["MenuNumber"] != null)
                    {
                        MenuNumber = c["MenuNumber"].InnerText;
                    }
                    if (c["ServerNumber"] != null)
                    {
                        ServerNumber = c["ServerNumber"].InnerText;
                    }
                    if (c["ServerName"] != null)
                    {
                        ServerName = c["ServerName"].InnerText;
                    }
                    if (c["UserType"] != null)
                    {
                        UserType = c["UserType"].InnerText;
                    }
                    if (c["UserTypeNumber"] != null)
                    {
                        UserTypeNumber = c["UserTypeNumber"].InnerText;
                    }
                    if (c["ServerCheckNumber"] != null)
                    {
                        ServerCheckNumber = c["ServerCheckNumber"].InnerText;
                    }
                    if (c["NumberInParty"] != null)
                    {
                        NumberInParty = c["NumberInParty"].InnerText;
                    }
                    if (c["CheckTotal"] != null)
                    {
                        decimal.TryParse(c["CheckTotal"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture,
                            out CheckTotal);
                    }
                    if (c["Tax1"] != null)
                    {
                        decimal.TryParse(c["Tax1"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Tax1);
                    }
                    if (c["Tax2"] != null)
                    {
                        decimal.TryParse(c["Tax2"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Tax2);
                    }
                    if (c["Tax3"] != null)
                    {
                        decimal.TryParse(c["Tax3"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Tax3);
                    }
                    if (c["TaxTotal"] != null)
                    {
                        decimal.TryParse(c["TaxTotal"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out TaxTotal);
                    }
                    if (c["OpenAtTerminal"] != null)
                    {
                        OpenAtTerminal = c["OpenAtTerminal"].InnerText;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One item line of a check. GetXmlData writes all 22 fields every time, empty ones as
        /// empty elements, so a round trip keeps every element present; the reader accepts any
        /// subset.
        /// </summary>
        public class ItemDetail
        {
            public string AltItemNumber = string.Empty;
            public string CellName = string.Empty;
            public string CellNumber = string.Empty;
            public string CoverCount = string.Empty;
            public string FemaleSeat = string.Empty;
            public decimal FullPrice = 0;
            public string ItemNumber = string.Empty;
            public string ItemName = string.Empty;
            public string MajorName = string.Empty;
            public string MajorNumber = string.Empty;
            public string MinorName = string.Empty;
            public string MinorNumber = string.Empty;
            public decimal NetPrice = 0;
            public string PrepSequence = string.Empty;
            public string PrepSequenceName = string.Empty;
            public string PriceLevel = string.Empty;
            public string ScreenNumber = string.Empty;
            public string Seat = string.Empty;
            public string SendTime = string.Empty;
            public string SentToPrep = string.Empty;
            public string SerialNumber = string.Empty;
            public string SplitItem = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "ItemDetail";

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlElement rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("AltItemNumber")).InnerText = AltItemNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("CellName")).InnerText = CellName;
                rootNode.AppendChild(xmlDoc.CreateElement("CellNumber")).InnerText = CellNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("CoverCount")).InnerText = CoverCount;
                rootNode.AppendChild(xmlDoc.CreateElement("FemaleSeat")).InnerText = FemaleSeat;
                // F2 here and plain F for NetPrice both give two decimals under the invariant
                // culture, so 3.5 is written as "3.50".
                rootNode.AppendChild(xmlDoc.CreateElement("FullPrice")).InnerText = FullPrice.ToString("F2", CultureInfo.InvariantCulture);
                rootNode.AppendChild(xmlDoc.CreateElement("ItemNumber")).InnerText = ItemNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("ItemName")).InnerText = ItemName;
                rootNode.AppendChild(xmlDoc.CreateElement("MajorName")).InnerText = MajorName;
                rootNode.AppendChild(xmlDoc.CreateElement("MajorNumber")).InnerText = MajorNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("MinorName")).InnerText = MinorName;
                rootNode.AppendChild(xmlDoc.CreateElement("MinorNumber")).InnerText = MinorNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("NetPrice")).InnerText = NetPrice.ToString("F", CultureInfo.InvariantCulture);
                rootNode.AppendChild(xmlDoc.CreateElement("PrepSequence")).InnerText = PrepSequence;
                rootNode.AppendChild(xmlDoc.CreateElement("PrepSequenceName")).InnerText = PrepSequenceName;
                rootNode.AppendChild(xmlDoc.CreateElement("PriceLevel")).InnerText = PriceLevel;
                rootNode.AppendChild(xmlDoc.CreateElement("ScreenNumber")).InnerText = ScreenNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("Seat")).InnerText = Seat;
                rootNode.AppendChild(xmlDoc.CreateElement("SendTime")).InnerText = SendTime;
                rootNode.AppendChild(xmlDoc.CreateElement("SentToPrep")).InnerText = SentToPrep;
                rootNode.AppendChild(xmlDoc.CreateElement("SerialNumber")).InnerText = SerialNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("SplitItem")).InnerText = SplitItem;

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Follows the other readers: missing elements keep defaults, unparsable prices become
            /// 0, and malformed XML stops parsing without an exception.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["AltItemNumber"] != null)
                    {
                        AltItemNumber = c["AltItemNumber"].InnerText;
                    }
                    if (c["CellName"] != null)
                    {
                        CellName = c["CellName"].InnerText;
                    }
                    if (c["CellNumber"] != null)
                    {
                        CellNumber = c["CellNumber"].InnerText;
                    }
                    if (c["CoverCount"] != null)
                    {
                        CoverCount = c["CoverCount"].InnerText;
                    }
                    if (c["FemaleSeat"] != null)
                    {
                        FemaleSeat = c["FemaleSeat"].InnerText;
                    }
                    if (c["FullPrice"] != null)
                    {
                        decimal.TryParse(c["FullPrice"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out FullPrice);
                    }
                    if (c["ItemNumber"] != null)
                    {
                        ItemNumber = c["ItemNumber"].InnerText;
                    }
                    if (c["ItemName"] != null)
                    {
                        ItemName = c["ItemName"].InnerText;
                    }
                    if (c["MajorName"] != null)
                    {
                        MajorName = c["MajorName"].InnerText;
                    }
                    if (c["MajorNumber"] != null)
                    {
                        MajorNumber = c["MajorNumber"].InnerText;
                    }
                    if (c["MinorName"] != null)
                    {
                        MinorName = c["MinorName"].InnerText;
                    }
                    if (c["MinorNumber"] != null)
                    {
                        MinorNumber = c["MinorNumber"].InnerText;
                    }
                    if (c["NetPrice"] != null)
                    {
                        decimal.TryParse(c["NetPrice"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out NetPrice);
                    }
                    if (c["PrepSequence"] != null)
                    {
                        PrepSequence = c["PrepSequence"].InnerText;
                    }
                    if (c["PrepSequenceName"] != null)
                    {
                        PrepSequenceName = c["PrepSequenceName"].InnerText;
                    }
                    if (c["PriceLevel"] != null)
                    {
                        PriceLevel = c["PriceLevel"].InnerText;
                    }
                    if (c["ScreenNumber"] != null)
                    {
                        ScreenNumber = c["ScreenNumber"].InnerText;
                    }
                    if (c["Seat"] != null)
                    {
                        Seat = c["Seat"].InnerText;
                    }
                    if (c["SendTime"] != null)
                    {
                        SendTime = c["SendTime"].InnerText;
                    }
                    if (c["SentToPrep"] != null)
                    {
                        SentToPrep = c["SentToPrep"].InnerText;
                    }
                    if (c["SerialNumber"] != null)
                    {
                        SerialNumber = c["SerialNumber"].InnerText;
                    }
                    if (c["SplitItem"] != null)
                    {
                        SplitItem = c["SplitItem"].InnerText;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        public class ItemDetailOption
        {
            public string ExcludeFromCheck = string.Empty;
            public string CellName = string.Empty;
            public string CellNumber = string.Empty;
            public string ItemName = string.Empty;
            public string ItemNumber = string.Empty;
            public string MajorName = string.Empty;
            public string MajorNumber = string.Empty;
            public string MinorName = string.Empty;
            public string MinorNumber = string.Empty;
            public string ScreenNumber = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "ItemDetailOption";

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// A card authorization. It is read from the CreditCardAuth elements of a queried check,
        /// and POSRequestToNativeFormat writes one into an order update to post a card payment.
        /// </summary>
        public class CreditCardAuth
        {
            public string ApprovalCode = string.Empty;
            public decimal AdditionalTip = 0;
            public decimal Amount = 0;
            public string CardHolderName = string.Empty;
            public string CardNumber = string.Empty;
            public string CardType = string.Empty;
            public bool Debit = false;
            /// <summary>
            /// When true, GetXmlData writes only ReferenceNumber and a DeleteAuthorization flag, so
            /// the authorization to remove is identified by its reference number alone.
            /// </summary>
            public bool DeleteAuthorization = false;
            public string DebitProcessing = "Y";
            public string ExpirationDate = string.Empty;
            public decimal Gratuity = 0;
            public string ReferenceNumber = string.Empty;
            public decimal GCRemainingBalance = 0;
            public bool RestrictEdit = true;
            public int SlipCopies = 0;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "CreditCardAuth";

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            /// <summary>
            /// ReferenceNumber is always the first element. Booleans go out as "Y" or "N", and
            /// amounts use "F" under the invariant culture, so 25 becomes "25.00".
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = ReferenceNumber;

                if (!DeleteAuthorization)
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("Amount")).InnerText = Amount.ToString("F", CultureInfo.InvariantCulture);
                    rootNode.AppendChild(xmlDoc.CreateElement("ApprovalCode")).InnerText = ApprovalCode.ToString();
                    rootNode.AppendChild(xmlDoc.CreateElement("CardNumber")).InnerText = CardNumber;
                    rootNode.AppendChild(xmlDoc.CreateElement("CardHolderName")).InnerText = CardHolderName;
                    rootNode.AppendChild(xmlDoc.CreateElement("Debit")).InnerText = Debit ? "Y" : "N";
                    rootNode.AppendChild(xmlDoc.CreateElement("ExpirationDate")).InnerText = ExpirationDate;
                    rootNode.AppendChild(xmlDoc.CreateElement("Gratuity")).InnerText = Gratuity.ToString("F", CultureInfo.InvariantCulture);
                    rootNode.AppendChild(xmlDoc.CreateElement("SlipCopies")).InnerText = SlipCopies.ToString();
                    rootNode.AppendChild(xmlDoc.CreateElement("DebitProcessing")).InnerText = DebitProcessing;
                    rootNode.AppendChild(xmlDoc.CreateElement("RestrictEdit")).InnerText = RestrictEdit ? "Y" : "N";
                    rootNode.AppendChild(xmlDoc.CreateElement("AdditionalTip")).InnerText = AdditionalTip.ToString("F", CultureInfo.InvariantCulture);
                    rootNode.AppendChild(xmlDoc.CreateElement("GCRemainingBalance")).InnerText = GCRemainingBalance.ToString("F", CultureInfo.InvariantCulture);
                }
                else
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("DeleteAuthorization")).InnerText = "Y";
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Reads Amount, ApprovalCode, CardNumber, CardHolderName, Debit, ExpirationDate,
            /// Gratuity, ReferenceNumber and SlipCopies. The remaining fields keep their defaults
            /// because no element is read for them.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["Amount"] != null)
                    {
                        decimal.TryParse(c["Amount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Amount);
                    }
                    if (c["ApprovalCode"] != null)
                    {
                        ApprovalCode = c["ApprovalCode"].InnerText;
                    }
                    if (c["CardNumber"] != null)
                    {
                        CardNumber = c["CardNumber"].InnerText;
                    }
                    if (c["CardHolderName"] != null)
                    {
                        CardHolderName = c["CardHolderName"].InnerText;
                    }
                    if (c["Debit"] != null)
                    {
                        // Only the exact text "Y" sets Debit; "y" or "Yes" read as false.
                        Debit = String.Equals(c["Debit"].InnerText, "Y");
                    }
                    if (c["ExpirationDate"] != null)
                    {
                        ExpirationDate = c["ExpirationDate"].InnerText;
                    }
                    if (c["Gratuity"] != null)
                    {
                        decimal.TryParse(c["Gratuity"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Gratuity);
                    }
                    if (c["ReferenceNumber"] != null)
                    {
                        ReferenceNumber = c["ReferenceNumber"].InnerText;
                    }
                    if (c["SlipCopies"] != null)
                    {
                        int.TryParse(c["SlipCopies"].InnerText, out SlipCopies);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// One tender inside a Payment: a type code, amount and tip, plus a CardPayment block for
        /// card tenders.
        /// </summary>
        public class PaymentDetail
        {
            /// <summary>
            /// Stays null until CardPayment is read or assigned, and GetXmlData writes the block
            /// only then. CloseTableIfPaidInFull fills CardPayment for each card tender but never
            /// touches it for the cash tender, so the cash entry goes out without a CardPayment
            /// element.
            /// </summary>
            private CardPayment _cardPayment;
            public string PaymentType = string.Empty;
            public decimal PaymentAmount = 0;
            public decimal PaymentTip = 0;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "PaymentDetail";

            public CardPayment CardPayment
            {
                get
                {
                    if (_cardPayment == null)
                    {
                        _cardPayment = new CardPayment();
                    }
                    return _cardPayment;
                }
                set
                {
                    _cardPayment = value;
                }
            }

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("PaymentType")).InnerText = PaymentType;
                rootNode.AppendChild(xmlDoc.CreateElement("PaymentAmount")).InnerText = PaymentAmount.ToString("F", CultureInfo.InvariantCulture);
                rootNode.AppendChild(xmlDoc.CreateElement("PaymentTip")).InnerText = PaymentTip.ToString("F", CultureInfo.InvariantCulture);

                if (_cardPayment != null)
                {
                    rootNode.InnerXml += CardPayment.Xml;
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Reads the type, amount and tip only; a nested CardPayment element is ignored.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["PaymentType"] != null)
                    {
                        PaymentType = c["PaymentType"].InnerText;
                    }
                    if (c["PaymentAmount"] != null)
                    {
                        decimal.TryParse(c["PaymentAmount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture,
                            out PaymentAmount);
                    }
                    if (c["PaymentTip"] != null)
                    {
                        decimal.TryParse(c["PaymentTip"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out PaymentTip);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Payment section of an order update: one PaymentHeader, then one PaymentDetail per tender
        /// in list order.
        /// </summary>
        public class Payment
        {
            public PaymentHeader PaymentHeader = new PaymentHeader();
            public List<PaymentDetail> PaymentDetail = new List<PaymentDetail>();
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "Payment";

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.InnerXml += PaymentHeader.Xml;

                foreach (PaymentDetail pd in PaymentDetail)
                {
                    rootNode.InnerXml += pd.Xml;
                }

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["PaymentHeader"] != null)
                    {
                        PaymentHeader.Xml = c["PaymentHeader"].OuterXml;
                    }

                    // Direct children named exactly PaymentDetail are appended to the existing
                    // list, so loading twice duplicates them.
                    foreach (var n in c.ChildNodes.Cast<XmlNode>().Where(x => x.Name.Equals("PaymentDetail")))
                    {
                        var pd = new PaymentDetail { Xml = n.OuterXml };
                        PaymentDetail.Add(pd);
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Cashier is always written, as an empty element when blank.
        /// </summary>
        public class PaymentHeader
        {
            public string Cashier = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "PaymentHeader";

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlElement rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("Cashier"));
                rootNode["Cashier"].InnerText = Cashier;

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["Cashier"] != null)
                    {
                        Cashier = c["Cashier"].InnerText;
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Card details of one PaymentDetail in an order update. CloseTableIfPaidInFull fills one
        /// from each card authorization read back from the check.
        /// </summary>
        public class CardPayment
        {
            public string ApprovalCode = string.Empty;
            public decimal AdditionalTip = 0;
            public decimal Amount = 0;
            public string CardNumber = string.Empty;
            public string CardType = string.Empty;
            public bool DebitCard = false;
            public string DebitProcessing = "Y";
            public string ExpirationDate = string.Empty;
            public decimal Gratuity = 0;
            public string ReferenceNumber = string.Empty;
            public bool RestrictEdit = true;
            public int SlipCopies = 0;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "CardPayment";

            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                // AdditionalTip is written only when positive, otherwise as an empty element.
                // Lower-case "f" without a culture follows the current thread culture for the
                // separator.
                rootNode.AppendChild(xmlDoc.CreateElement("AdditionalTip")).InnerText = AdditionalTip > 0 ? AdditionalTip.ToString("f") : "";
                rootNode.AppendChild(xmlDoc.CreateElement("CardType")).InnerText = CardType;
                rootNode.AppendChild(xmlDoc.CreateElement("CardNumber")).InnerText = CardNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("ExpirationDate")).InnerText = ExpirationDate;
                rootNode.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = ReferenceNumber;
                rootNode.AppendChild(xmlDoc.CreateElement("ApprovalCode")).InnerText = ApprovalCode;
                rootNode.AppendChild(xmlDoc.CreateElement("Amount")).InnerText = Amount.ToString("F", CultureInfo.InvariantCulture);
                rootNode.AppendChild(xmlDoc.CreateElement("Gratuity")).InnerText = Gratuity.ToString("F", CultureInfo.InvariantCulture);
                rootNode.AppendChild(xmlDoc.CreateElement("SlipCopies")).InnerText = SlipCopies.ToString();
                // A CardType of "9" omits DebitCard and DebitProcessing; that value is both the
                // gift code and the cash code. Any other type, an empty one included, writes both
                // elements.
                if (!String.Equals(CardType, __CARDTYPE_GIFT.ToString()))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("DebitCard")).InnerText = DebitCard ? "Y" : "N";
                    rootNode.AppendChild(xmlDoc.CreateElement("DebitProcessing")).InnerText = DebitProcessing;
                }
                rootNode.AppendChild(xmlDoc.CreateElement("RestrictEdit")).InnerText = RestrictEdit ? "Y" : "N";

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// AdditionalTip is not read back; all other written elements are. DebitCard and
            /// RestrictEdit become true only for the exact text "Y".
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                    XmlNode c = xmlDoc[__XMLROOTNODENAME];

                    if (c == null)
                    {
                        return;
                    }

                    if (c["CardType"] != null)
                    {
                        CardType = c["CardType"].InnerText;
                    }
                    if (c["CardNumber"] != null)
                    {
                        CardNumber = c["CardNumber"].InnerText;
                    }
                    if (c["ExpirationDate"] != null)
                    {
                        ExpirationDate = c["ExpirationDate"].InnerText;
                    }
                    if (c["ReferenceNumber"] != null)
                    {
                        ReferenceNumber = c["ReferenceNumber"].InnerText;
                    }
                    if (c["ApprovalCode"] != null)
                    {
                        ApprovalCode = c["ApprovalCode"].InnerText;
                    }
                    if (c["Amount"] != null)
                    {
                        decimal.TryParse(c["Amount"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Amount);
                    }
                    if (c["Gratuity"] != null)
                    {
                        decimal.TryParse(c["Gratuity"].InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, out Gratuity);
                    }
                    if (c["SlipCopies"] != null)
                    {
                        int.TryParse(c["SlipCopies"].InnerText, out SlipCopies);
                    }
                    if (c["DebitCard"] != null)
                    {
                        DebitCard = c["DebitCard"].InnerText.Equals("Y");
                    }
                    if (c["DebitProcessing"] != null)
                    {
                        DebitProcessing = c["DebitProcessing"].InnerText;
                    }
                    if (c["RestrictEdit"] != null)
                    {
                        RestrictEdit = c["RestrictEdit"].InnerText.Equals("Y");
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Body of an order update. Header values come first, then whichever of Check,
        /// CreditCardAuth and Payment exist, in that order. Each exists only after its property was
        /// read or assigned, so the caller chooses the sections by what it touches.
        /// </summary>
        public class UpdateOrder
        {
            /// <summary>
            /// Static, so one value is shared by every UpdateOrder in the process and written into
            /// each of them.
            /// </summary>
            public static int AutoReprintCheckCopies;
            public string CheckNumber = string.Empty;
            public string ErrorLevel = string.Empty;
            public string Function = string.Empty;
            /// <summary>
            /// Always written, so the default 0 is sent explicitly.
            /// </summary>
            public int GuestCheckCopies;
            public string ReferenceNumber = string.Empty;
            // ReSharper disable once InconsistentNaming
            public const string __XMLROOTNODENAME = "UpdateOrder";

            private Check _check;
            public Check Check
            {
                get
                {
                    if (_check == null)
                    {
                        _check = new Check();
                    }
                    return _check;
                }
                set
                {
                    _check = value;
                }
            }

            private CreditCardAuth _creditCardAuth;
            public CreditCardAuth CreditCardAuth
            {
                get
                {
                    if (_creditCardAuth == null)
                    {
                        _creditCardAuth = new CreditCardAuth();
                    }
                    return _creditCardAuth;
                }
                set
                {
                    _creditCardAuth = value;
                }
            }

            private Payment _payment;
            public Payment Payment
            {
                get
                {
                    if (_payment == null)
                    {
                        _payment = new Payment();
                    }
                    return _payment;
                }
                set
                {
                    _payment = value;
                }
            }

            public string Xml
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            /// <summary>
            /// POSRequestToNativeFormat touches Check and CreditCardAuth, so a posted payment holds
            /// a check header and one authorization. CloseTableIfPaidInFull touches Check and
            /// Payment, so a close holds a check header and the tenders but no CreditCardAuth.
            /// </summary>
            private string GetXmlData()
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                // ReSharper disable once PossibleNullReferenceException
                XmlNode rootNode = xmlDoc[__XMLROOTNODENAME];

                rootNode.AppendChild(xmlDoc.CreateElement("AutoReprintCheckCopies")).InnerText =
                    AutoReprintCheckCopies.ToString();

                if (!string.IsNullOrWhiteSpace(CheckNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("CheckNumber")).InnerText = CheckNumber;
                }

                if (!string.IsNullOrWhiteSpace(ErrorLevel))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ErrorLevel")).InnerText = ErrorLevel;
                }

                if (!string.IsNullOrWhiteSpace(Function))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("Function")).InnerText = Function;
                }

                rootNode.AppendChild(xmlDoc.CreateElement("GuestCheckCopies")).InnerText = GuestCheckCopies.ToString();

                if (!string.IsNullOrWhiteSpace(ReferenceNumber))
                {
                    rootNode.AppendChild(xmlDoc.CreateElement("ReferenceNumber")).InnerText = ReferenceNumber;
                }

                if (_check != null)
                {
                    rootNode.InnerXml += Check.Xml;
                }

                if (_creditCardAuth != null)
                {
                    rootNode.InnerXml += CreditCardAuth.Xml;
                }

                if (_payment != null)
                {
                    rootNode.InnerXml += Payment.Xml;
                }

                return xmlDoc.InnerXml;
            }

            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.InnerXml = xmlData;
                }
                catch (Exception)
                {
                }
            }
        }

        #endregion

        /// <summary>
        /// Request most recently passed to ProcessRequest. ParseCheckQueryResponse reads its Server
        /// to skip other servers' checks, and its Check and Table to pick the error code when
        /// nothing is found.
        /// </summary>
        private POSRequest _request;
        /// <summary>
        /// Set to true at the end of CloseTableIfPaidInFull on this instance. The early returns for
        /// disabled auto-close, a check not paid in full, or a check not found leave it unchanged.
        /// </summary>
        public bool ProcessingComplete;
        /// <summary>
        /// Static counter behind GetRequestId. Every instance shares it, so the helper instances
        /// CloseTableIfPaidInFull creates continue the same sequence. It starts again from zero in
        /// each process, so file names can repeat across runs.
        /// </summary>
        private static int __REQUESTID;
        /// <summary>
        /// {0} takes the six-digit padded id. Id 42 gives REQ_000042.XML in the open-checks request
        /// folder, answered by OC000042.XML in the response folder.
        /// </summary>
        public const string __OPENCHECKSREQUESTFILENAME = "REQ_{0}.XML";
        public const string __OPENCHECKSRESPONSEFILENAME = "OC{0}.XML";
        /// <summary>
        /// Text that DropXmlFileForResponse writes to the request file; it must be set before that
        /// call.
        /// </summary>
        public string NativeRequest { get; set; }
        /// <summary>
        /// Filled by DropXmlFileForResponse. Its polling loops run only while this is blank, so it
        /// must be cleared before every exchange on the same instance, or the previous reply is
        /// taken as the new one.
        /// </summary>
        public string NativeResponse { get; set; }
        /// <summary>
        /// Every exception SendRequestToPOS catches is added here.
        /// </summary>
        public List<Exception> Exceptions = new List<Exception>();
        /// <summary>
        /// {0} takes the padded id, as with the open-checks request name.
        /// </summary>
        public const string __ORDERUPDATEREQUESTFILENAME = "ORDER{0}.XML";
        /// <summary>
        /// A wildcard, not a format string: String.Format returns it unchanged because it has no
        /// placeholder. The name does not carry the request id, so DropXmlFileForResponse lists
        /// every matching file and picks the reply by its check and reference numbers.
        /// </summary>
        public const string __ORDERUPDATERESPONSEFILENAME = "OUTP*.XML";

        public POS_POSitouch()
        {

        }

        /// <summary>
        /// Queries one check and, if its card authorizations cover it or cash payments were
        /// supplied, sends an order update that closes it with those tenders. Both exchanges run
        /// through DropXmlFileForResponse on a separate instance. serverId and checkId are sent as
        /// given, and checkId must equal the check's number text exactly. Failures are only logged;
        /// the caller learns the outcome from the log and from ProcessingComplete.
        /// </summary>
        public void CloseTableIfPaidInFull(string serverId, string checkId, List<ZenbeVia.ProcessorResponseParam> cashPayments = null)
        {
            if (!AutoCloseCompletedChecks)
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.CloseTableIfPaidInFull: Auto-close disabled");
                return;
            }

            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Verifying if Check {0} is paid in full", checkId));

            // A separate instance keeps this object's NativeRequest and NativeResponse untouched.
            // Its NativeResponse starts null, which the polling loops treat as empty.
            POS_POSitouch pos = new POS_POSitouch();
            POSitouchOpenCheckQueryRequest req = new POSitouchOpenCheckQueryRequest();

            // A fresh id names this query's files; the order update below draws another one.
            req.ResponseFileId = GetRequestId();
            req.ServerNumber = serverId;
            req.CheckNumber = checkId;

	        // Example: id 7 gives "000007", so the query goes out as REQ_000007.XML and its reply
	        // is awaited as OC000007.XML.
	        string requestIdPadded = req.ResponseFileId.ToString().PadLeft(6, '0');
            string reqFileName = String.Format(__OPENCHECKSREQUESTFILENAME, requestIdPadded);
            string respFileName = String.Format(__OPENCHECKSRESPONSEFILENAME, requestIdPadded);

            string reqFilePathAndName = Path.Combine(OpenChecksRequestPath, reqFileName);
            string respFilePathAndName = Path.Combine(OpenChecksResponsePath, respFileName);

            pos.NativeRequest = req.Xml;

            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Request => {0}", pos.NativeRequest));

            // false means the request could not be written or no reply came within the wait. The
            // method then logs and ends, still marking ProcessingComplete.
            if (pos.DropXmlFileForResponse(checkId, reqFilePathAndName, respFilePathAndName, false, req.ResponseFileId.ToString()))
            {
                try
                {
                    // Removes ItemDetail elements, paired or self-closing, from a copy used only
                    // for the log line. Singleline lets the lazy .*? span line breaks and stop at
                    // the first closing tag.
                    string itemDetailPattern = @"<\s*ItemDetail\b[^>]*>.*?</\s*ItemDetail\s*>|<\s*ItemDetail\b[^>]*/\s*>";
                    string strippedResponse = System.Text.RegularExpressions.Regex.Replace(pos.NativeResponse, itemDetailPattern, string.Empty, System.Text.RegularExpressions.RegexOptions.Singleline);
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0} (ItemDetail removed)", strippedResponse));
                }
                catch (Exception e)
                {
                    RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Response ItemDetail stripping exception => {0}", e.Message));
                }

                // Parsed from the full reply, not the stripped copy, so item lines stay available
                // on the Check.
                POSitouchOpenCheckQueryResponse resp = new POSitouchOpenCheckQueryResponse { Xml = pos.NativeResponse };

                // Check numbers are compared as exact strings, so "42" and "042" do not match, and
                // the method logs that no checks were returned.
                if (resp.Checks.Any( x => x.CheckHeader.CheckNumber.Equals( checkId ) ))
                {
                    // With duplicate check numbers in the reply, only the first is used.
                    Check check = resp.Checks.FirstOrDefault(x => x.CheckHeader.CheckNumber.Equals(checkId));

                    // Supplied cash payments bypass the paid-in-full test, so a check with cash is
                    // closed even when its card authorizations alone fall short.
                    if (cashPayments != null && cashPayments.Count > 0)
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} has cash payments, continuing to close", checkId));
                    }
                    else if (!check.PaidInFull)
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog,
                            String.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} is not paid in full ({1} due, {2} paid)",
                                checkId,
                                check.CheckHeader.CheckTotal.ToString("f"),
                                check.CreditCardAuthorizations.Sum(a => a.Amount - a.Gratuity).ToString("f")));

                        return;
                    }

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} is paid in full, closing check", checkId));

                    POSitouchOrderUpdateRequest updateOrder = new POSitouchOrderUpdateRequest();

                    updateOrder.ResponseFileId = GetRequestId();
                    updateOrder.UpdateOrder.CheckNumber = checkId;
                    // Function code 4, together with the check and server numbers on the header,
                    // selects the check to act on.
                    updateOrder.UpdateOrder.Function = "4";
                    updateOrder.UpdateOrder.Check.CheckHeader.CheckNumber = checkId;
                    updateOrder.UpdateOrder.Check.CheckHeader.ServerNumber = serverId;
                    // The reference number is the update's own id, which DropXmlFileForResponse
                    // compares with the reply's ReferenceNumber. Example: a query with id 7
                    // followed by this update with id 8 sends "8" and accepts only a confirmation
                    // carrying "8" for this check.
                    updateOrder.UpdateOrder.ReferenceNumber = updateOrder.ResponseFileId.ToString();

                    // Each card authorization on the check becomes one card tender, ordered by
                    // card number, so blank numbers come first.
                    foreach    ( CreditCardAuth auth in check.CreditCardAuthorizations.OrderBy( a => a.CardNumber ) )
                    {
                        PaymentDetail paymentDetail = new PaymentDetail();

                        // Amount and gratuity are copied both to the tender and to its CardPayment
                        // block.
                        paymentDetail.PaymentAmount = auth.Amount;
                        paymentDetail.PaymentTip = auth.Gratuity;

                        // Card authorizations are sent with payment type 3; the cash tender below
                        // uses type 1.
                        paymentDetail.PaymentType = "3";

                        paymentDetail.CardPayment.Amount = auth.Amount;
                        paymentDetail.CardPayment.ApprovalCode = auth.ApprovalCode;
                        // A blank number is sent as sixteen zeros. The card type below is still
                        // derived from the blank original, which yields the cash code.
                        paymentDetail.CardPayment.CardNumber = ! String.IsNullOrWhiteSpace( auth.CardNumber ) ? auth.CardNumber : "0000000000000000";
                        paymentDetail.CardPayment.CardType = GetCardTypeByCardPrefix(auth.CardNumber).ToString();
                        // DebitCard is true only when the prefix resolves to the debit code. Gift
                        // and cash entries also skip the debit elements through CardPayment's own
                        // check.
                        paymentDetail.CardPayment.DebitCard = paymentDetail.CardPayment.CardType.Equals(__CARDTYPE_DEBIT.ToString());
                        paymentDetail.CardPayment.DebitProcessing = "Y";
                        // The expiry is sent as the placeholder xxxx rather than a date.
                        paymentDetail.CardPayment.ExpirationDate = "xxxx";
                        paymentDetail.CardPayment.ReferenceNumber = auth.ReferenceNumber;
                        paymentDetail.CardPayment.RestrictEdit = true;
                        paymentDetail.CardPayment.SlipCopies = 0;
                        paymentDetail.CardPayment.Gratuity = auth.Gratuity;


                        updateOrder.UpdateOrder.Payment.PaymentDetail.Add( paymentDetail );
                    }

                    // All supplied cash payments are merged into one tender.
                    if (cashPayments != null && cashPayments.Count > 0)
                    {
                        PaymentDetail paymentDetail = new PaymentDetail();
                        int approvedAmount = 0;
                        int tip = 0;

                        foreach (var payment in cashPayments)
                        {
                            // Amounts arrive in cents, are summed as integers and then divided by
                            // 100. Example: payments of 1250 and 500 with a tip of 200 give a
                            // tender of 17.50 with tip 2.00.
                            approvedAmount += Convert.ToInt32(payment.ApprovedAmount);
                            tip += Convert.ToInt32(payment.Tip);
                        }

                        paymentDetail.PaymentAmount += (Convert.ToDecimal(approvedAmount) / 100);
                        paymentDetail.PaymentType = "1";

                        paymentDetail.PaymentTip += ( Convert.ToDecimal(tip) /100);

                        // A zero cash total adds no tender. The update is still sent, since cash
                        // payments already bypassed the paid-in-full test.
                        if (paymentDetail.PaymentAmount != 0)
                        {
                            updateOrder.UpdateOrder.Payment.PaymentDetail.Add(paymentDetail);
                        }

                    }

                    reqFileName = String.Format(__ORDERUPDATEREQUESTFILENAME, requestIdPadded);
                    // The reply is found by wildcard in OrderResponsePath rather than by name,
                    // then matched on check and reference number.
                    respFileName = __ORDERUPDATERESPONSEFILENAME;
                    reqFilePathAndName = Path.Combine(OrderRequestPath, reqFileName);
                    respFilePathAndName = Path.Combine(OrderResponsePath, respFileName);

                    pos.NativeRequest = updateOrder.Xml;
                    // Cleared so the order-update polling does not stop at once on the query reply
                    // still held in NativeResponse.
                    pos.NativeResponse = String.Empty;

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Request => {0}", pos.NativeRequest));

                    if     ( pos.DropXmlFileForResponse( checkId, reqFilePathAndName, respFilePathAndName, true, updateOrder.ResponseFileId.ToString() ) )
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));

                        OrderConfirmation orderConf = new OrderConfirmation();
                        orderConf.Xml = pos.NativeResponse;

                        // 0 is success. Any other code, including -1 when the reply had no
                        // Transaction, is logged with its ResponseText.
                        if( orderConf.Transaction.ResponseCode == 0 )
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Check {0} successfully closed", checkId));
                        }
                        else
                        {
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Could not close check {0} ({1}: {2})", checkId, orderConf.Transaction.ResponseCode, orderConf.ResponseText));
                        }
                    }
                    else
                    {
                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));
                    }
                }
                else
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.CloseTableIfPaidInFull: No checks returned");
                    return;
                }
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.CloseTableIfPaidInFull: Response => {0}", pos.NativeResponse));
            }

            ProcessingComplete = true;
        }

        /// <summary>
        /// Keeps the request for ParseCheckQueryResponse's filters, then runs the whole build,
        /// exchange and parse path.
        /// </summary>
        public POSResponse ProcessRequest( POSRequest request )
        {
            _request = request;
            return SendRequestToPOS( request );
        }

        private void DeleteAuthorization( Check check, string referenceNumber )
        {
            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.DeleteAuthorization: Deleting Cash placeholder authorization for Check {0}", check.CheckHeader.CheckNumber ) );

            POSitouchOrderUpdateRequest deleteAuthRequest = new POSitouchOrderUpdateRequest();

            deleteAuthRequest.ResponseFileId = GetRequestId();
            deleteAuthRequest.UpdateOrder.CheckNumber = check.CheckHeader.CheckNumber;
            deleteAuthRequest.UpdateOrder.Function = "1"; // AUTHORIZ
            deleteAuthRequest.UpdateOrder.ErrorLevel = "2"; // Ignore disparity errors, provide appropriate error code
            deleteAuthRequest.UpdateOrder.CreditCardAuth.DeleteAuthorization = true;
            deleteAuthRequest.UpdateOrder.CreditCardAuth.ReferenceNumber = referenceNumber;
            deleteAuthRequest.UpdateOrder.Check.CheckHeader.ServerNumber = check.CheckHeader.ServerNumber;

            string requestIdPadded = deleteAuthRequest.ResponseFileId.ToString().PadLeft(6, '0');
            string reqFileName = String.Format(__ORDERUPDATEREQUESTFILENAME, requestIdPadded);
            string respFileName = String.Format(__ORDERUPDATERESPONSEFILENAME, requestIdPadded);

            string reqFilePathAndName = Path.Combine(OrderRequestPath, reqFileName);
            string respFilePathAndName = Path.Combine(OrderResponsePath, respFileName);

            POS_POSitouch pos = new POS_POSitouch() {NativeRequest = deleteAuthRequest.Xml};

            if(pos.DropXmlFileForResponse(check.CheckHeader.CheckNumber, reqFilePathAndName, respFilePathAndName, true))
            {
                if ( _TablePayLog >= 1) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.DeleteAuthorization: Delete Cash placeholder success") );
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DeleteAuthorization: Delete Cash placeholder failed"));
            }
        }

        /// <summary>
        /// Tests the first six characters of each mask in a fixed order and returns on the first
        /// match. Blank input gives the cash code, and an unmatched prefix gives the Visa code. A
        /// number that GetPositouchCardNumber built from the JCB template, for instance, starts
        /// with that mask's six characters and maps back to __CARDTYPE_JCB, which is 7.
        /// </summary>
        private int GetCardTypeByCardPrefix( string cardNumber )
        {
            if     ( String.IsNullOrWhiteSpace( cardNumber ) )
            {
                return __CARDTYPE_CASH;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_AMEX.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_AMEX;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_DEBIT.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_DEBIT;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_DINERS.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_DINERS;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_DISCOVER.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_DISCOVER;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_GIFT.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_GIFT;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_JCB.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_JCB;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_MASTERCARD.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_MASTERCARD;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_VISA.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_VISA;
            }

            if     ( cardNumber.StartsWith( __CARDMASK_CASH.Substring( 0, 6 ) ) )
            {
                return __CARDTYPE_CASH; // There is no "cash" type in POSitouch Enum - 9 is returned for errors (GIFT)
            }

            // Any prefix that matches no mask falls back to the Visa code.
            return __CARDTYPE_VISA;
        }

        /// <summary>
        /// Builds the card number text sent in a CreditCardAuth. The first six characters are the
        /// supplied ones when they are all digits, otherwise the template prefix chosen by
        /// cardType. The middle is all x, and the last four are the supplied digits, or 0000 if
        /// they are not numeric.
        /// </summary>
        private string GetPositouchCardNumber( string cardNumber, string cardType )
        {
            // Masked copy for the log only: "1234567890123456" is logged as "************3456",
            // and four characters or fewer are logged unmasked.
            string cardNumberForLog = cardNumber != null && cardNumber.Length > 4 ? cardNumber.Substring( cardNumber.Length - 4 ).PadLeft( cardNumber.Length, '*' ) : cardNumber;
            if ( _TablePayLog >= 1) RaiseAnnounceLogging( LogType.CommLog, String.Format("Card Number: {0}, card type {1}", cardNumberForLog, cardType) );

            bool goodPrefix = false;
            string last4 = "0000";
            string first6 = "000000";

            // The middle width keeps the output as long as the input for numbers over 12
            // characters: 16 characters give 6 x's and a 16-character result, 18 give 8 x's and an
            // 18-character result. Inputs of 12 or fewer characters get 6 x's. The width is
            // computed before the four-digit padding below, so a four-character input also gets 6.
            int centerExpandSize = cardNumber.Length > 12 ? cardNumber.Length - 10 : 6;  // Expect card mask to be 16 in length - if supplied card is OOL (e.g. 18 chars), adjust xxx expansion

            // Some simple validity checks
            if     ( cardNumber.Length == 4 )
            {
                // A bare last-four such as "3456" becomes "************3456". Its first six are
                // not digits, so the result is the template prefix, six x's and 3456.
                cardNumber = String.Format( "************{0}", cardNumber );
            }
            else if( String.IsNullOrWhiteSpace( cardNumber ) )
            {
                // Empty input becomes all stars with 0000, which also takes the template prefix
                // and ends in 0000.
                cardNumber = "************0000"; // Probably signifies cash, "placeholder"
            }

            // Substitute in supplied values as appropriate
            if ( cardNumber.Length >= 12 )
            {
                // The supplied prefix is kept only when the number has at least 12 characters and
                // all six leading characters are digits. A number masked with stars or x's in its
                // first six falls back to the template.
                if ( cardNumber.Substring( 0, 6 ).All( c => Char.IsDigit( c ) ) )
                {
                    goodPrefix = true;
                    first6 = cardNumber.Substring( 0, 6 );
                }
            }

            if ( cardNumber.Length >= 4 )
            {
                if ( cardNumber.Substring( cardNumber.Length-4 ).All( c => Char.IsNumber( c ) ) )
                {
                    last4 = cardNumber.Substring( cardNumber.Length-4 );
                }
            }

            string newCardNumber = String.Empty;
            string template;

            // cardType is matched exactly and case-sensitively; any other value, including "VISA",
            // lower-case names or null, takes the Visa mask.
            switch ( cardType )
            {
                case "AMEX" :
                    template = __CARDMASK_AMEX;
                    break;
                case "DEBIT" :
                case "BANK" :
                    template = __CARDMASK_DEBIT;
                    break;
                case "DINERS" :
                    template = __CARDMASK_DINERS;
                    break;
                case "DISCOVER" :
                    template = __CARDMASK_DISCOVER;
                    break;
                case "GIFT" :
                    template = __CARDMASK_GIFT;
                    break;
                case "JCB" :
                    template = __CARDMASK_JCB;
                    break;
                case "M/C" :
                    template = __CARDMASK_MASTERCARD;
                    break;
                case "CASH": // Force cash placeholder numbers regardless
                    template = __CARDMASK_CASH;
                    break;
                default :
                    template = __CARDMASK_VISA; // default to VISA
                    break;
            }

            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "Template {0}", template ) );

            string templateFirst6 = template.Substring( 0, 6 );

            if ( goodPrefix )
            {
                // Example: "1234567890123456" with type "AMEX" keeps its own prefix and gives
                // "123456xxxxxx3456"; the type matters only when the prefix is not usable.
                newCardNumber = String.Format( "{0}{1}{2}", first6, String.Empty.PadLeft( centerExpandSize, 'x' ), last4 );
            }
            else
            {
                newCardNumber = String.Format( "{0}{1}{2}", templateFirst6, String.Empty.PadLeft( centerExpandSize, 'x' ), last4 );
            }

            return newCardNumber;
        }

        /// <summary>
        /// Increments the shared counter and returns the new value, so the first id in a process is
        /// 1, and a counter at 41 yields 42.
        /// </summary>
        private int GetRequestId()
        {
            return __REQUESTID = ( __REQUESTID + 1 );
        }

        /// <summary>
        /// Example: "AB 12" becomes "AB_12"; only the space character is replaced.
        /// </summary>
        private string GetPOSitouchSafeString( string authCode )
        {
            // Replace spaces in auth code, as POSitouch treats them as delimiter
            return authCode.Replace( " ", "_" );
        }

        /// <summary>
        /// Maps an order confirmation to a POSResponse. A reply lacking OrderConfirmation or
        /// Transaction leaves ResponseCode at -1, which takes the default branch with the
        /// unknown-code text. A non-string posResponseData makes the cast throw, and the catch
        /// turns that into ERROR_UNSPECIFIED.
        /// </summary>
        private POSResponse ParseCheckPaymentResponse( POSRequest request, object posResponseData )
        {
            POSResponse resp = new POSResponse();

            try
            {
                OrderConfirmation ocResponse = new OrderConfirmation( (string) posResponseData );

                int transactionResult = ocResponse.Transaction.ResponseCode;

                switch (transactionResult)
                {
                    // Only code 1 is mapped to a specific error. Every other non-zero code, or a
                    // missing code, returns an unspecified error.
                    case 0:
                        break;
                    case 1:
                        resp.ErrorCode = ResultCodes.ERROR_TABLENOTFOUND;
                        break;
                    default :
                        resp.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                        resp.ErrorMessage = ocResponse.ResponseText;
                        break;
                }
            }
            catch (Exception e)
            {
                RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.ParseCheckPaymentResponse: Exception => " + e.ToString());
                resp.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }

            return resp;
        }

        /// <summary>
        /// Turns an open-checks reply into tables of unpaid checks, with amounts in cents. Checks
        /// already paid in full are dropped, and the rest are filtered by server, check and table.
        /// Each remaining check is grouped into one POSTable per table number, and its amount is
        /// reduced by what is already authorized. Blank or "0" in the request's Check or Table
        /// means no filter on that value.
        /// </summary>
        private POSResponse ParseCheckQueryResponse( POSRequest request, object posResponseData )
        {
            POSResponse resp = new POSResponse() { SupportsTipOnlyPayments = true};
            POSitouchOpenCheckQueryResponse nativeResponse = new POSitouchOpenCheckQueryResponse( (string) posResponseData );

            try
            {
                // If unpaid checks exist but the filters below skip all of them, the response
                // carries no error code and an empty table list. The error branch runs only when
                // there are no checks or all are paid.
                if     ( nativeResponse.Checks.Count > 0 && nativeResponse.Checks.Any( x => x.PaidInFull == false ) )
                {
                    foreach ( Check nativeCheck in nativeResponse.Checks.Where( x => x.PaidInFull == false ) )
                    {
                        // If check ID is 0 (checks found for server), ignore checks specific to other servers in order to avoid table conflicts
                        if ( ! String.IsNullOrWhiteSpace( _request.Server ) && ! nativeCheck.CheckHeader.ServerNumber.Equals( _request.Server ) )
                        {
                            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping check owned by other server" );
                            continue;
                        }

                        // Check and table numbers are compared as exact strings.
                        if ( ! String.IsNullOrWhiteSpace( request.Check ) && request.Check != "0" && nativeCheck.CheckHeader.CheckNumber.ToString() != request.Check )
                        {
                            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping check, not # requested" );
                            continue;
                        }

                        if ( !String.IsNullOrWhiteSpace( request.Table ) && request.Table != "0" && nativeCheck.CheckHeader.TableNumber.ToString() != request.Table )
                        {
                            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Skipping Table, not # requested" );
                            continue;
                        }

                        bool tableFound = true;

                        POSTable posTable;

                        // Checks on the same table number share one POSTable, so two unpaid checks
                        // on table 12 produce one table holding two checks.
                        posTable = resp.Tables.Find( x => x.tableNumber == nativeCheck.CheckHeader.TableNumber.ToString() );

                        if     ( posTable == null )
                        {
                            tableFound = false;
                            posTable = new POSTable();
                            posTable.tableName = nativeCheck.CheckHeader.TableNumber.ToString();
                        }

                        posTable.tableNumber = nativeCheck.CheckHeader.TableNumber.ToString();
                        resp.TableNumber = nativeCheck.CheckHeader.TableNumber.ToString();

                        POSCheck posCheck = new POSCheck();

                        foreach ( CreditCardAuth auth in nativeCheck.CreditCardAuthorizations )
                        {
                            // Decimal amounts become integer cents. Convert.ToInt32 rounds to the
                            // nearest value with halves to even, so 12.345 gives 1234.5 and then
                            // 1234.
                            posCheck.CheckPayments.Add( new POSCheckPayment { Amount = Convert.ToInt32( auth.Amount * 100 ), AuthCode = GetPOSitouchSafeString( auth.ApprovalCode ), ReferenceNumber = auth.ReferenceNumber, Tip = Convert.ToInt32( auth.Gratuity * 100 ) } );
                        }

                        posCheck.server = nativeCheck.CheckHeader.ServerNumber.ToString();
                        posCheck.amount = Convert.ToInt32( nativeCheck.CheckHeader.CheckTotal*100 );
                        // TaxTotal is not used; the tax is the sum of the three separate tax
                        // fields.
                        posCheck.taxAmount = Convert.ToInt32( ( nativeCheck.CheckHeader.Tax1 + nativeCheck.CheckHeader.Tax2 + nativeCheck.CheckHeader.Tax3 ) * 100 );
                        posCheck.number = nativeCheck.CheckHeader.CheckNumber.ToString();
                        posCheck.tableLabel = nativeCheck.CheckHeader.TableNumber;
                        posCheck.tableNumber = nativeCheck.CheckHeader.TableNumber;

                        if     ( nativeCheck.CheckHeader.ExpectedGratuityAmount > 0 )
                        {
                            if     ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.ParseCheckQueryResponse: Table has expected gratuity of {0}", nativeCheck.CheckHeader.ExpectedGratuityAmount ) );
                            if     ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.ParseCheckQueryResponse: Gratuity Payments made => {0}", posCheck.CheckPayments.Sum( p => p.Tip ) ) );

                            // Only card gratuities count toward the expected gratuity. The
                            // remaining tip is the expected amount in cents minus the tips already
                            // paid.
                            if     ( posCheck.CheckPayments.Sum( p => p.Tip ) < ( nativeCheck.CheckHeader.ExpectedGratuityAmount * 100 ) )
                            {
                                int remainingTip = Convert.ToInt32( nativeCheck.CheckHeader.ExpectedGratuityAmount * 100 ) - posCheck.CheckPayments.Sum( p => p.Tip );

                                if     ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.ParseCheckQueryResponse: Remaining required gratuity => {0}", remainingTip ) );

                                posCheck.tipAmount = remainingTip;
                                posCheck.tipMandatory = true;

                                // With PFAMajorVer 0, the remaining tip is folded into the amount
                                // owed instead of being left only as a mandatory tip.
                                if ( request.PFAMajorVer == 0 )
                                {
                                    if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.ParseCheckQueryResponse: PFA version {0} does not support included gratuity, adding to total", request.PFAMajorVer ) );

                                    posCheck.amount += remainingTip;
                                }
                            }
                        }

                        // Authorized amounts are subtracted; gratuities are not. Example: a total
                        // of 45.50 gives 4550, and an expected gratuity of 8.00 with one
                        // authorization of 20.00 carrying a 3.00 gratuity leaves 500 mandatory.
                        // With PFAMajorVer 0 the amount becomes 5050, and the 20.00 authorization
                        // brings it to 3050.
                        foreach ( CreditCardAuth auth in nativeCheck.CreditCardAuthorizations )
                        {
                            posCheck.amount -= Convert.ToInt32( auth.Amount * 100 );
                        }

                        posTable.checks.Add( posCheck );
                        posTable.server = nativeCheck.CheckHeader.ServerNumber.ToString();

                        if     ( posTable != null )
                        {
                            posCheck.tableNumber = posTable.tableNumber;
                        }

                        // A new table is added only after its first check is attached, so later
                        // checks with the same number find it through Find above.
                        if     ( ! tableFound )
                        {
                            if     ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Table not in list, adding" );

                            resp.Tables.Add( posTable );
                        }
                        else
                        {
                            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: Table already in list" );
                        }
                    }
                }
                else
                {
                    if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, "POS_POSitouch.ParseCheckQueryResponse: no valid checks found" );

                    // The error code follows what was asked for: a specific check gives
                    // ERROR_CHECKNOTFOUND, otherwise a specific table gives ERROR_TABLENOTFOUND,
                    // otherwise ERROR_NOCHECKSFORSERVER.
                    if     ( ! String.IsNullOrWhiteSpace( _request.Check ) && ! _request.Check.Equals( "0" ) )
                    {
                        resp.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
                    }
                    else if( ! String.IsNullOrWhiteSpace( _request.Table ) && ! _request.Table.Equals( "0" ) )
                    {
                        resp.ErrorCode = ResultCodes.ERROR_TABLENOTFOUND;
                    }
                    else
                    {
                        resp.ErrorCode = ResultCodes.ERROR_NOCHECKSFORSERVER;
                    }
                }
            }
            catch (Exception e)
            {
                RaiseAnnounceLogging(LogType.ErrorLog, "Exception parsing Check Query response => " + e.ToString());

                // Any exception discards the tables built so far and returns the generic failure
                // response.
                resp = POSResponse.GetFailMessage();
                resp.ErrorMessage = "System Error";
            }

            if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "Parsing complete, returning {0} tables, {1} check(s)", resp.Tables.Count, resp.Tables.Sum( t => t.checks.Count ) ) );

            return resp;
        }

        /// <summary>
        /// Only Query and PostPaymentToPOS replies are parsed. For any other code, including the
        /// other check lookups that POSRequestToNativeFormat sends as open-check queries, the
        /// freshly constructed POSResponse is returned as is.
        /// </summary>
        protected override POSResponse ParseResponse( POSRequest request, object posResponseData )
        {
            POSResponse posResponse = new POSResponse();

            switch ( request.TransactionCode )
            {
                case POSRequest.TransactionCodes.Query :
                    try {
                        posResponse = ParseCheckQueryResponse(request, posResponseData);
                    } catch (Exception e) {
                        RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.ParseResponse: Exception (Query) => " + e.ToString());
                        posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                    }
                    break;
                case POSRequest.TransactionCodes.PostPaymentToPOS :
                    try {
                        posResponse = ParseCheckPaymentResponse(request, posResponseData);
                    } catch (Exception e) {
                        RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.ParseResponse: Exception (PostPaymentToPOS) => " + e.ToString());
                        posResponse.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
                    }
                    break;
            }

            return posResponse;
        }

        /// <summary>
        /// Converts the generic request to one of the two native requests. ResponseFileId is still
        /// 0 here; SendRequestToPOS stamps it afterwards.
        /// </summary>
        protected override object POSRequestToNativeFormat( POSRequest request )
        {
            POSitouchRequest req = null;

            switch ( request.TransactionCode )
            {
                case POSRequest.TransactionCodes.ChecksByCheckNo :
                case POSRequest.TransactionCodes.ChecksByServerNo :
                case POSRequest.TransactionCodes.ChecksByTable :
                case POSRequest.TransactionCodes.TablesByCashier :
                case POSRequest.TransactionCodes.Query :
                    // The five lookup codes all become the same open-checks query; only the
                    // server, table and check values differ.
                    req = new POSitouchOpenCheckQueryRequest();
                    POSitouchOpenCheckQueryRequest openCheckReq = (POSitouchOpenCheckQueryRequest) req;
                    openCheckReq.ServerNumber = request.Server;
                    openCheckReq.TableNumber = request.Table;
                    openCheckReq.CheckNumber = request.Check;
                    break;
                case POSRequest.TransactionCodes.PostPaymentToPOS :
                    req = new POSitouchOrderUpdateRequest();
                    POSitouchOrderUpdateRequest updOrderReq = (POSitouchOrderUpdateRequest) req;

                    decimal amt;
                    decimal tip;
                    decimal srchg;
                    decimal csback;

                    // Failed parses leave 0, so a missing amount posts an authorization of 0.00.
                    // Amounts are taken as cents: "2500" becomes 25.00, and a tip of "350" becomes
                    // 3.50.
                    decimal.TryParse( request.PaymentResponse.ApprovedAmount, NumberStyles.Any, CultureInfo.InvariantCulture, out amt );
                    decimal.TryParse( request.PaymentResponse.Tip, NumberStyles.Any, CultureInfo.InvariantCulture, out tip );
                    decimal.TryParse( request.PaymentResponse.Surcharge, NumberStyles.Any, CultureInfo.InvariantCulture, out srchg );
                    decimal.TryParse( request.PaymentResponse.CashBack, NumberStyles.Any, CultureInfo.InvariantCulture, out csback );

                    if (amt != 0)
                        amt = amt/100;

                    if (tip != 0)
                        tip = tip/100;

                    updOrderReq.UpdateOrder.CheckNumber = request.Check;
                    updOrderReq.UpdateOrder.Check.CheckHeader.ServerNumber = request.Server;
                    updOrderReq.UpdateOrder.ErrorLevel = "2";
                    // Function code 3, together with the check number and the server on the check
                    // header, identifies where the authorization is posted.
                    updOrderReq.UpdateOrder.Function = "3";
                    updOrderReq.UpdateOrder.GuestCheckCopies = 0;
                    // ResponseFileId is still 0 at this point, so this sets "0"; SendRequestToPOS
                    // overwrites it with the stamped id before the XML is generated.
                    updOrderReq.UpdateOrder.ReferenceNumber = updOrderReq.ResponseFileId.ToString();

                    updOrderReq.UpdateOrder.CreditCardAuth.Amount = Convert.ToDecimal( amt );
                    updOrderReq.UpdateOrder.CreditCardAuth.ApprovalCode = GetPOSitouchSafeString( request.PaymentResponse.AuthCode );
                    updOrderReq.UpdateOrder.CreditCardAuth.CardHolderName = GetPOSitouchSafeString( request.PaymentResponse.CustomerName );
                    // Debit is set from CardTypePT, and only for the exact text "DEBIT". The
                    // card-number template below is chosen from CardType instead, where "DEBIT"
                    // and "BANK" both select the debit mask.
                    updOrderReq.UpdateOrder.CreditCardAuth.Debit = String.Equals(request.PaymentResponse.CardTypePT, "DEBIT");
                    // The expiry is sent as the placeholder xxxx, as in CloseTableIfPaidInFull.
                    updOrderReq.UpdateOrder.CreditCardAuth.ExpirationDate = "xxxx";
                    updOrderReq.UpdateOrder.CreditCardAuth.Gratuity = Convert.ToDecimal( tip );
                    updOrderReq.UpdateOrder.CreditCardAuth.SlipCopies = 0;
                    // The supplied number is reduced to a prefix, x's and the last four digits
                    // before it is written.
                    updOrderReq.UpdateOrder.CreditCardAuth.CardNumber = GetPositouchCardNumber( request.PaymentResponse.CardNumber, request.PaymentResponse.CardType );

                    // The gift and cash tests use CardTypePT with exact, case-sensitive
                    // comparison.
                    if ( request.PaymentResponse.CardTypePT.Equals( "GIFT" ) )
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.AdditionalTip = updOrderReq.UpdateOrder.CreditCardAuth.Gratuity;
                        updOrderReq.UpdateOrder.CreditCardAuth.GCRemainingBalance = updOrderReq.UpdateOrder.CreditCardAuth.Gratuity;
                    }

                    // Reference number: cash uses the auth code. Other payments take the first
                    // non-blank of TermRefNo, TransactionReferenceNumber and InvoiceNo, and fall
                    // back to the auth code with spaces replaced.
                    if ( request.PaymentResponse.CardTypePT.Equals( "CASH" ) )
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.ReferenceNumber = GetPOSitouchSafeString( request.PaymentResponse.AuthCode );
                    }
                    else if ( !String.IsNullOrWhiteSpace( request.PaymentResponse.TermRefNo ) )
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.TermRefNo;
                    }
                    else if( !String.IsNullOrWhiteSpace( request.PaymentResponse.TransactionReferenceNumber ) )
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.TransactionReferenceNumber;
                    }
                    else if( !String.IsNullOrWhiteSpace( request.PaymentResponse.InvoiceNo ) )
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.ReferenceNumber = request.PaymentResponse.InvoiceNo;
                    }
                    else
                    {
                        updOrderReq.UpdateOrder.CreditCardAuth.ReferenceNumber = GetPOSitouchSafeString( request.PaymentResponse.AuthCode );
                    }
                    break;
            }

            // null for any transaction code not listed above. SendRequestToPOS then fails on its
            // first use of the result, and its general catch returns ERROR_UNSPECIFIED.
            return req;
        }

        /// <summary>
        /// Builds the native request, stamps a new id, writes it through DropXmlFileForResponse and
        /// parses the reply with ParseResponse. A write failure or timeout gives
        /// ERROR_COMMUNICATION.
        /// </summary>
        protected override POSResponse SendRequestToPOS( POSRequest request )
        {
            try
            {
                POSitouchRequest postpaymentRequest = (POSitouchRequest) POSRequestToNativeFormat( request );
                // The id is stamped only after conversion, which is why the order update's
                // reference number is re-synced below.
                postpaymentRequest.ResponseFileId = GetRequestId();
                bool isOrderUpdate = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS;

	            // PostPaymentToPOS uses the order folders and the wildcard reply pattern; every
	            // other code uses the open-checks folders and an id-specific reply name.
	            string reqFileName = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? __ORDERUPDATEREQUESTFILENAME : __OPENCHECKSREQUESTFILENAME;
	            string respFileName = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? __ORDERUPDATERESPONSEFILENAME : __OPENCHECKSRESPONSEFILENAME;
	            string reqPath = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? OrderRequestPath : OpenChecksRequestPath;
	            string respPath = request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS ? OrderResponsePath : OpenChecksResponsePath;

                var requestIdPadded = postpaymentRequest.ResponseFileId.ToString().PadLeft(6, '0');

                string reqFileNameWithId = String.Format( reqFileName, requestIdPadded );
                // For order updates this returns the wildcard unchanged, as it has no placeholder.
                string respFileNameWithId = String.Format(respFileName, requestIdPadded);

	            string reqFilePathAndName = Path.Combine( reqPath, reqFileNameWithId );
                string respFilePathAndName = Path.Combine(respPath, respFileNameWithId);

                if (postpaymentRequest is POSitouchOpenCheckQueryRequest)
                {
                    NativeRequest = ((POSitouchOpenCheckQueryRequest)postpaymentRequest).Xml;

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.SendRequestToPOS: POSitouch Check Query Request => {0}", NativeRequest));
                }
                else
                {
                    ((POSitouchOrderUpdateRequest)postpaymentRequest).UpdateOrder.ReferenceNumber = postpaymentRequest.ResponseFileId.ToString(); // Force sync prior to write for later RQ/RS matching
                    NativeRequest = ((POSitouchOrderUpdateRequest)postpaymentRequest).Xml;

                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.SendRequestToPOS: POSitouch Post Payment Request => {0}", NativeRequest));
                }

                // Clears any reply from an earlier call on this instance, since the polling in
                // DropXmlFileForResponse stops as soon as NativeResponse holds text.
                NativeResponse = String.Empty;

	            // request.Check and the id text are used only by the order-update scan to
	            // recognise its reply; query replies are recognised by file name alone.
	            if     ( DropXmlFileForResponse( request.Check, reqFilePathAndName, respFilePathAndName, isOrderUpdate, postpaymentRequest.ResponseFileId.ToString() ) )
                {
                    if     ( ! String.IsNullOrWhiteSpace( NativeResponse ) )
                    {
                        return ParseResponse( request, NativeResponse );
                    }
                    else
                    {
                        return POSResponse.GetFailMessage();
                    }
                }
                else
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Failed to write request file");

                    return new POSResponse()
                           {
                               ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                               ErrorMessage = "Unable to communicate with POS"
                           };
                }
            }
            catch (IOException e)
            {
                // All three handlers record the exception, log the request and response text, and
                // return an error. IOException and SocketException give a communication failure;
                // anything else gives an unspecified error.
                RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Connection Exception " + e.ToString());
                Exceptions.Add(e);
                LogNativeRequestResponse( e, NativeRequest, NativeResponse );
                return new POSResponse()
                       {
                           ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                           ErrorMessage = "Unable to communicate with POS"
                       };
            }
            catch ( System.Net.Sockets.SocketException e )
            {
                RaiseAnnounceLogging( LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Connection Exception " + e.ToString() );
                Exceptions.Add( e );
                LogNativeRequestResponse( e, NativeRequest, NativeResponse );
                return new POSResponse()
                {
                    ErrorCode = ResultCodes.ERROR_COMMUNICATION,
                    ErrorMessage = "Unable to communicate with POS"
                };
            }
            catch (Exception e)
            {
                RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.SendRequestToPOS: Exception " + e.ToString());
                Exceptions.Add(e);
                LogNativeRequestResponse( e, NativeRequest, NativeResponse );
                return new POSResponse()
                       {
                           ErrorCode = ResultCodes.ERROR_UNSPECIFIED,
                           ErrorMessage = "Unknown error encountered"
                       };
            }
        }

        /// <summary>
        /// Logs the exception message with the full request and reply text, only when _TablePayLog
        /// is at least 1.
        /// </summary>
        private void LogNativeRequestResponse(Exception ex, string nativeRequest, string nativeResponse)
        {
            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.LogNativeRequestResponse: Exception {0}\r\nREQUEST => {1}\r\nRESPONSE => {2}", ex.Message, nativeRequest, nativeResponse));
        }

        /// <summary>
        /// Writes NativeRequest to dropFileNameAndPath and waits up to 15 seconds for a reply,
        /// storing it in NativeResponse. With isOrderUpdate, it scans by wildcard and matches on
        /// checkNumber and referenceNumber; otherwise the reply is the single file at
        /// responseFileNameAndPath. Returns false if the write fails or nothing arrives in time.
        /// NativeResponse must be blank on entry.
        /// </summary>
        private bool DropXmlFileForResponse(string checkNumber, string dropFileNameAndPath, string responseFileNameAndPath, bool isOrderUpdate, string referenceNumber = "")
        {
            // A reply file already sitting under the expected name is deleted before the request
            // is written, so it cannot be read as the answer; ids restart in each process, so
            // names can repeat. A failed delete is only logged.
            if ( File.Exists( responseFileNameAndPath ) )
            {
                if ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.DropXmlFileForResponse: WARNING!  Expected Response File ({0}) already exists!", responseFileNameAndPath ) );

                try
                {
                    var respFile = new FileInfo( responseFileNameAndPath );
                    if     ( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.ErrorLog, String.Format( "POS_POSitouch.DropXmlFileForResponse: Existing Response File last written {0}", respFile.LastWriteTime.ToString( "yyyy-MM-dd HH:mm:ss" ) ) );
                    respFile.Delete();

                    if( _TablePayLog >= 1 ) RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.DropXmlFileForResponse: Existing Response File deleted ({0})", responseFileNameAndPath ) );
                }
                catch (Exception)
                {
                    RaiseAnnounceLogging( LogType.CommLog, String.Format( "POS_POSitouch.DropXmlFileForResponse: Exception while inspecting/deleting existing Response file ({0})", responseFileNameAndPath ) );
                }
            }

            try
            {
                string directory = Path.GetDirectoryName(dropFileNameAndPath);
                // The request goes to a GUID-named file in the same folder and is then renamed to
                // its final name, so the final name appears only once the content is complete.
                // File.Move throws if the final name already exists, and the method then returns
                // false.
                string tempFileName = String.Format("{0}.renvolia-drop", Guid.NewGuid());
                string tempPath = Path.Combine(directory, tempFileName);
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse: Writing request (temp: {0}, file: {1}) => ", tempPath, dropFileNameAndPath) + NativeRequest);

                File.WriteAllText(tempPath, NativeRequest); // write-in-temp, move for POSitouch to consume
                File.Move(tempPath, dropFileNameAndPath);
            }
            catch (Exception e)
            {
                RaiseAnnounceLogging(LogType.ErrorLog, "POS_POSitouch.DropXmlFileForResponse: Exception writing request => " + e.Message);

                return false;
            }

            DateTime resTime = DateTime.Now;
            // The 15-second window starts after the request file is in place and bounds both
            // polling loops together.
            DateTime resTimeout = resTime.AddSeconds( 15 );

            if ( isOrderUpdate )
            {
                // Order-update replies carry no request id in their names, so every file matching
                // the pattern is read on each pass, every 50 ms.
                while( String.IsNullOrWhiteSpace(NativeResponse) && (DateTime.Now < resTimeout))
                {
                    var files = Directory.GetFiles(Path.GetDirectoryName(responseFileNameAndPath), Path.GetFileName(responseFileNameAndPath));
                    foreach(var file in files)
                    {
                        if (!file.Contains("*"))
                        {
                            try
                            {
                                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found order update response file ({0})...", file));

                                string fileContents = String.Empty;
                                // A locked file is retried up to 20 times, 250 ms apart, about
                                // five seconds in total. A successful read breaks out with retries
                                // left.
                                int readRetries = 20;
                                do
                                {
                                    try
                                    {
                                        fileContents = File.ReadAllText(file);
                                        break;
                                    }
                                    catch (Exception e)
                                    {
                                        RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Exception => {0} ({1})... {2} retries remaining", e.Message, file, readRetries));
                                        // Retry open on fail in the case of exception ("The process cannot access the file because it is being used by another process.)
                                        if (readRetries > 0)
                                        {
                                            readRetries--;
                                            Thread.Sleep(250);
                                        }
                                    }
                                } while (readRetries > 0);

                                if (String.IsNullOrWhiteSpace(fileContents) && readRetries == 0)
                                {
                                    RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): No response, read retries exhausted ({0})", file));
                                }

                                // Only files whose text contains OrderConfirmation are parsed, and
                                // only one whose Transaction carries this check number and
                                // reference number is taken. Other matching files are left where
                                // they are.
                                if (fileContents.Contains("OrderConfirmation"))
                                {
                                    OrderConfirmation respConfirmation = new OrderConfirmation(fileContents);

                                    // Assume this is the response to order update by checking check and ref number
                                    if (respConfirmation.Transaction.CheckNumber.Equals(checkNumber) &&
                                        respConfirmation.Transaction.ReferenceNumber.Equals(referenceNumber))
                                    {
                                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found expected order update response for {0}", checkNumber));
                                        // Setting NativeResponse ends the outer loop after this
                                        // pass, and the break below stops scanning further files.
                                        NativeResponse = fileContents;

                                        try
                                        {
                                            // Deleting the consumed reply keeps a later scan from
                                            // matching it again. A failure here is logged and the
                                            // reply is still used.
                                            File.Delete(file);

                                            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Successfully deleted order update response file ({0})", file));
                                        }
                                        catch (Exception ex)
                                        {
                                            RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Unable to delete order update response file ({0}) Exception => ", file) + ex.ToString());
                                        }

                                        break;
                                    }
                                    else
                                    {
                                        if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Found unexpected order update response, found {0} (check {1}, ref {2})", checkNumber, respConfirmation.Transaction.CheckNumber, respConfirmation.Transaction.ReferenceNumber));
                                    }
                                }

                            }
                            catch (Exception e)
                            {
                                RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (OrderUpdate): Unable to read order update response file ({0}) Exception => ", file) + e.ToString());
                            }
                        }
                    }

                    Thread.Sleep(50);
                }
            }

            // Query wait: polls every 10 ms for the exact reply file. After an order-update scan
            // this loop does not run, since that scan ends either with a reply or with the window
            // used up.
            while (string.IsNullOrWhiteSpace(NativeResponse) && (DateTime.Now < resTimeout))
            {
                if (File.Exists(responseFileNameAndPath))
                {
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): Found query response file ({0})", responseFileNameAndPath));

                    try
                    {
	                    var fileContents = string.Empty;
                        int readRetries = 20;
                        do
                        {
                            try
                            {
                                fileContents = File.ReadAllText(responseFileNameAndPath);
                                break;
                            }
                            catch (Exception e)
                            {
                                RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): Exception => {0} ({1})... {2} retries remaining", e.Message, responseFileNameAndPath, readRetries));
                                // Retry open on fail in the case of exception ("The process cannot access the file because it is being used by another process.)
                                if (readRetries > 0)
                                {
                                    readRetries--;
                                    Thread.Sleep(250);
                                }
                            }
                        } while (readRetries > 0);

                        if (String.IsNullOrWhiteSpace(fileContents) && readRetries == 0)
                        {
                            RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): No response, read retries exhausted ({0})", responseFileNameAndPath));
                        }

                        // Whatever was read is stored, so after exhausted retries NativeResponse
                        // stays empty and polling continues while time remains.
                        NativeResponse = fileContents;

                        try
                        {
                            // The reply is deleted once read, so it is not found again by a later
                            // request reusing the same id.
                            File.Delete(responseFileNameAndPath);
                            if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): Successfully deleted query response file ({0})", responseFileNameAndPath));
                        }
                        catch (Exception ex)
                        {
                            RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): EXCEPTION deleting query response file ({0}) Exception => ", responseFileNameAndPath) + ex.ToString());
                        }
                    }
                    catch (Exception e)
                    {
                        RaiseAnnounceLogging(LogType.ErrorLog, String.Format("POS_POSitouch.DropXmlFileForResponse (Query): EXCEPTION reading query response file ({0}) Exception => ", responseFileNameAndPath) + e.ToString());
                    }
                }

                Thread.Sleep(10);
            }

            // Logging only: the reply is parsed into a separate document and the ItemDetail
            // elements are removed there, while NativeResponse keeps the full text. If parsing
            // fails, the exception and the full reply are logged instead.
            if     ( ! String.IsNullOrWhiteSpace( NativeResponse ) )
            {
                // Strip large, verbose ItemDetail from response logging
                try
                {
                    var xmlDoc = new XmlDocument { InnerXml = NativeResponse };
                    foreach (XmlNode n in xmlDoc.ChildNodes)
                    {
                        StripItemData(xmlDoc, n);
                    }
                    if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail removed) => {0}", xmlDoc.InnerXml));
                }
                catch (Exception e)
                {
                    RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail stripping exception) => {0}", e.ToString()));
                    RaiseAnnounceLogging(LogType.CommLog, String.Format("POS_POSitouch.DropXmlFileForResponse: POSitouch Response (ItemDetail removed) => {0}", NativeResponse));
                }
            }
            else
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.DropXmlFileForResponse: POSitouch returned no response");
            }

            // Returns false only when the window has passed with no reply. A reply stored in time
            // returns true, whatever its content.
            if     ( DateTime.Now > resTimeout && String.IsNullOrWhiteSpace( NativeResponse ) )
            {
                if (_TablePayLog >= 1) RaiseAnnounceLogging(LogType.CommLog, "POS_POSitouch.DropXmlFileForResponse: Timeout waiting for POSitouch response (10 seconds)");
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Removes every ItemDetail element below n, at any depth, and gives each parent that lost
        /// some an __ITEMS_REMOVED__ attribute holding the count. A node without children, such as
        /// an XML declaration at the top of the document, returns at once.
        /// </summary>
        public void StripItemData(XmlDocument doc, XmlNode n)
        {
            if (!n.HasChildNodes) return;
            var nodesForRemoval = new List<XmlNode>();
            int removedNodes = 0;

            foreach (XmlNode n2 in n.ChildNodes)
            {
                if (n2.Name.Equals("ItemDetail"))
                {
                    nodesForRemoval.Add(n2); // Not allowed otherwise (changing iteration w/ remove)
                }
                else if (n2.HasChildNodes)
                {
                    // Recursion into non-ItemDetail children reaches ItemDetail at any depth. An
                    // ItemDetail's own children are not visited because the whole element is
                    // removed.
                    StripItemData(doc, n2);
                }
            }

            foreach (XmlNode nodeForRemoval in nodesForRemoval)
            {
                n.RemoveChild(nodeForRemoval);
                removedNodes++;
            }

            // Provide some context
            if (removedNodes > 0)
            {
                // Example: a Check with three ItemDetail children ends up with
                // __ITEMS_REMOVED__="3", so the log shows how many lines were dropped.
                XmlAttribute attrItemsRemoved = doc.CreateAttribute("__ITEMS_REMOVED__");

                attrItemsRemoved.Value = removedNodes.ToString();
                n.Attributes.Append(attrItemsRemoved);
            }
        }
    }
}
