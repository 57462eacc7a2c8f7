/*
 * Builds a gift-card order-create request from the current processor request, sends it through the
 * shared web API client and passes the reply to ParseResponse. CreateGiftPromoCardOrder copies the
 * location, POS transaction and register ids into an individual order, then adds the customer
 * fields found in the request's Customer XML. It attaches that order's XML to a request that
 * CreateGiftCardRequest makes for the given transaction type.
 */
using ca.renvolia.platforms.promo;
using ca.renvolia.www.GiftCardCore;
using System.Xml;

namespace GiftCardUniversal
{
    partial class RequestProcessing
    {
        /// <summary>
        /// Creates a gift card order for the customer named in the request
        /// </summary>
        private void GiftCards_Order()
        {
            // Passes the create type explicitly, because without an argument the method would use
            // its commit default.
            GiftCardRequest giftCardRequest = CreateGiftPromoCardOrder(GiftCardRequest.TransactionTypes.GIFT_CARD_ORDER_CREATE);
            // Nothing here catches an exception from the send, so ParseResponse runs only when a
            // response comes back.
            GiftCardResponse giftCardResult = Program.WebAPIClient.ProcessRequest(giftCardRequest);
            ParseResponse(giftCardResult);
        }

        /// <summary>
        /// Builds the order request: the order (individual, from the request's location) with the
        /// customer fields of the request's Customer XML travels serialized in GiftCardOrder.
        /// </summary>
        private GiftCardRequest CreateGiftPromoCardOrder(GiftCardRequest.TransactionTypes transType = GiftCardRequest.TransactionTypes.GIFT_CARD_ORDER_COMMIT)
        {
            GiftPromoCardOrder giftPromoCardOrder = new GiftPromoCardOrder(GiftPromoCardOrder.OrderTypes.Individual, _processorRequest.LocID);
            giftPromoCardOrder.POSTransId = _processorRequest.POSTransNo;
            giftPromoCardOrder.RegisterId = _processorRequest.RegID;

            XmlDocument dom = new XmlDocument();
            // With no resolver, the Customer XML cannot pull in external DTDs or entities while it
            // is parsed.
            dom.XmlResolver = null;
            dom.InnerXml = _processorRequest.Customer;

            // Only the direct children of the document's first node are read, so the customer
            // element must be that first node. Tag names are compared upper-cased, so <City> and
            // <CITY> both match. A repeated tag leaves its last value, and unknown tags are
            // ignored.
            foreach (XmlNode em in dom.ChildNodes[0].ChildNodes)
            {
                switch (em.Name.ToUpper())
                {
                    case "CUSTOMERNUMBER":
                        giftPromoCardOrder.CustomerNumber = em.InnerText;
                        break;
                    case "COMPANYNAME":
                        giftPromoCardOrder.CustomerCompanyName = em.InnerText;
                        break;
                    case "NAME":
                        giftPromoCardOrder.CustomerName = em.InnerText;
                        break;
                    case "ADDRESS1":
                        giftPromoCardOrder.CustomerAddress1 = em.InnerText;
                        break;
                    case "ADDRESS2":
                        giftPromoCardOrder.CustomerAddress2 = em.InnerText;
                        break;
                    case "ADDRESS3":
                        giftPromoCardOrder.CustomerAddress3 = em.InnerText;
                        break;
                    case "CITY":
                        giftPromoCardOrder.CustomerCity = em.InnerText;
                        break;
                    case "PROVINCE":
                        giftPromoCardOrder.CustomerProvince = em.InnerText;
                        break;
                    case "COUNTRY":
                        giftPromoCardOrder.CustomerCountry = em.InnerText;
                        break;
                    case "PHONE":
                        giftPromoCardOrder.CustomerPhoneNumber = em.InnerText;
                        break;
                    case "EMAIL":
                        giftPromoCardOrder.CustomerEmailAddress = em.InnerText;
                        break;
                }
            }

            GiftCardRequest giftCardRequest = CreateGiftCardRequest(transType);
            // The order goes in as its XML form, built from the fields set above; customer fields
            // absent from the XML are left as the order constructor set them.
            giftCardRequest.GiftCardOrder = giftPromoCardOrder.Xml;
            return giftCardRequest;
        }
    }
}
