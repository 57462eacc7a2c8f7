/*
 * Models a purchase of gift cards at a register and converts it to and from XML. GiftCardPurchase
 * keeps a bindable list of GiftCard items, looked up by card number, and sums their amounts. Each
 * GiftCard serializes its own fields, and the purchase's XML places those card fragments under a
 * GiftCards element. Loading a purchase parses each child element back into a GiftCard and passes
 * it through AddGiftCard, so a repeated card number in the input makes the whole load fail. The
 * string methods for adding, modifying and removing cards upper-case the card number first, and
 * every string setter trims its value, so assigning null throws NullReferenceException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Xml;
using System.Globalization;
using PayLTool;

namespace BeldeTra
{
    /// <summary>
    /// Holds the register, cashier and cards of one purchase; only Register and the cards go
    /// through Xml, so Cashier is neither written nor read there.
    /// </summary>
    public class GiftCardPurchase
    {
        /// <summary>
        /// Has the same text as GiftCard's root name, so a purchase document and each card fragment
        /// inside it both use a GiftCard element.
        /// </summary>
        public const string __XMLROOTNODENAME      = "GiftCard";

        public const string __ELEMENT_REGISTER      = "Register";
        public const string __ELEMENT_GIFTCARDS     = "GiftCards";

        private string _cashier = string.Empty;
        public string Cashier
        {
            get { return _cashier; }
            set { _cashier = value.Trim(); }
        }

        /// <summary>
        /// BindingList raises change notifications for adds and removes; replacing the list through
        /// the setter swaps the whole collection, and later duplicate checks run against the new
        /// one.
        /// </summary>
        private BindingList<GiftCard> _giftCards = new BindingList<GiftCard>();
        public BindingList<GiftCard> GiftCards
        {
            get { return _giftCards; }
            set { _giftCards = value; }
        }

        private string _register = string.Empty;
        public string Register
        {
            get { return _register; }
            set { _register = value.Trim(); }
        }

        /// <summary>
        /// Sums Amount over every card; an empty list gives 0, and cards of 25 and 10.5 give 35.5.
        /// </summary>
        public double TotalValueOfAllCards
        {
            get { return GiftCards.Sum(x => x.Amount); }
        }

        /// <summary>
        /// Reading rebuilds the XML from current state on each access; assigning loads into this
        /// instance without clearing it, so loaded cards are appended and clash with any card
        /// number already present.
        /// </summary>
        public string Xml
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }

        public GiftCardPurchase()
        {
            
        }

        ~GiftCardPurchase()
        {
            _giftCards.Clear();
        }

        /// <summary>
        /// The number is upper-cased before the card is built and CardNumber's setter then trims
        /// it, so " ab1 " is stored as "AB1"; a null number throws before anything is added.
        /// </summary>
        public void AddGiftCard(string renvoliaTransactionNumber, string posTransactionNumber, string giftCardNumber, double amount)
        {
            giftCardNumber = giftCardNumber.ToUpper();
            AddGiftCard
            ( new GiftCard
                { Amount                        = amount
                , CardNumber                    = giftCardNumber
                , RenvoliaTransactionNumber   = renvoliaTransactionNumber
                , POSTransactionNumber          = posTransactionNumber
                }
            );
        }

        /// <summary>
        /// Rejects a second card with an equal number using ordinal, case-sensitive Equals; this
        /// overload does not upper-case, so "ab1" and "AB1" added here are treated as different
        /// cards.
        /// </summary>
        public void AddGiftCard(GiftCard giftCard)
        {
            if (GiftCards.FirstOrDefault(x => x.CardNumber.Equals(giftCard.CardNumber)) != null)
            {
                throw new Exception(string.Format("Gift Card {0} has already been added", giftCard.CardNumber));
            }
            GiftCards.Add(giftCard);
        }

        /// <summary>
        /// Replaces the matching card's amount rather than adding to it: a card holding 20 set with
        /// 5 ends at 5. The upper-cased argument must match the stored number exactly, with no
        /// surrounding spaces. An unknown number does nothing, and a null number throws from
        /// ToUpper, which sits outside the try.
        /// </summary>
        public void ModifyGiftCardFund(string giftCardNumber, double amount)
        {
            giftCardNumber = giftCardNumber.ToUpper();
            try
            {
                GiftCard giftCard = _giftCards.FirstOrDefault(x => x.CardNumber.Equals(giftCardNumber));
                if (giftCard == null)
                {
                    return;
                }
                giftCard.Amount = amount;
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Looks the card up twice, once to test for it and once to pass to Remove; removing an
        /// absent number does nothing, and a null number throws before the try.
        /// </summary>
        public void RemoveGiftCard(string giftCardNumber)
        {
            giftCardNumber = giftCardNumber.ToUpper();
            try
            {
                if (_giftCards.FirstOrDefault(x => x.CardNumber.Equals(giftCardNumber)) != null)
                {
                    _giftCards.Remove(_giftCards.FirstOrDefault(x => x.CardNumber.Equals(giftCardNumber)));
                }
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Writes Register, then appends each card's own fragment to GiftCards by concatenating
        /// InnerXml, for example
        /// &lt;GiftCard&gt;&lt;Register&gt;R1&lt;/Register&gt;&lt;GiftCards&gt;&lt;GiftCard&gt;…&lt;/GiftCard&gt;&lt;/GiftCards&gt;&lt;/GiftCard&gt;,
        /// with no XML declaration.
        /// </summary>
        private string GetXmlData()
        {
            XmlDocument dataXml = new XmlDocument();
            dataXml.AppendChild(dataXml.CreateElement(__XMLROOTNODENAME));
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_REGISTER));
            dataXml[__XMLROOTNODENAME][__ELEMENT_REGISTER].InnerText = Register;

            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_GIFTCARDS));
            foreach (GiftCard giftCard in _giftCards)
            {
                dataXml[__XMLROOTNODENAME][__ELEMENT_GIFTCARDS].InnerXml += giftCard.Xml;
            }
            
            return dataXml.InnerXml;
        }

        /// <summary>
        /// If the root is missing, the object is left unchanged, and a missing Register or
        /// GiftCards element is skipped. Every child under GiftCards is parsed as a card whatever
        /// its name. Any failure becomes one generic exception, including a bad card field or a
        /// duplicate number, and cards added before the failure stay in the list.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                XmlDocument dataXml = new XmlDocument();
                dataXml.InnerXml = xmlData;
                if (dataXml[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_REGISTER] != null)
                {
                    Register = dataXml[__XMLROOTNODENAME][__ELEMENT_REGISTER].InnerText;
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_GIFTCARDS] != null)
                {
                    foreach (XmlNode node in dataXml[__XMLROOTNODENAME][__ELEMENT_GIFTCARDS])
                    {
                        GiftCard giftCard = new GiftCard();
                        giftCard.Xml = node.OuterXml;
                        AddGiftCard(giftCard);
                    }
                }

            }
            catch (Exception)
            {
                throw new Exception("Invalid XML for GiftCard");
            }
        }
    }

    /// <summary>
    /// One card line: an amount, a number, an optional expiration date and two transaction numbers,
    /// each round-tripped through its own flat child element.
    /// </summary>
    public class GiftCard
    {
        public const string __XMLROOTNODENAME                       = "GiftCard";

        public const string __ELEMENT_AMOUNT                        = "Amount";
        public const string __ELEMENT_CARDNUMBER                    = "CardNumber";
        public const string __ELEMENT_EXPIRATIONDATE                = "ExpirationDate";
        public const string __ELEMENT_RENVOLIATRANSACTIONNUMBER   = "RenvoliaTransactionNumber";
        public const string __ELEMENT_POSTRANSACTIONNUMBER          = "POSTransactionNumber";

        private double _amount = 0;
        public double Amount
        {
            get { return _amount; }
            set { _amount = value; }
        }


        private string _cardNumber = string.Empty;
        public string CardNumber
        {
            get { return _cardNumber; }
            set { _cardNumber = value.Trim(); }
        }

        /// <summary>
        /// Null means no expiration; it is written as an empty element, and an empty element leaves
        /// the value unchanged on load.
        /// </summary>
        private DateTime? _expirationDate = null;
        public DateTime? ExpirationDate
        {
            get { return _expirationDate; }
            set { _expirationDate = value; }
        }

        private string _renvoliaTransactionNumber = string.Empty;
        public string RenvoliaTransactionNumber
        {
            get { return _renvoliaTransactionNumber; }
            set { _renvoliaTransactionNumber = value.Trim(); }
        }

        private string _posTransactionNumber = string.Empty;
        public string POSTransactionNumber
        {
            get { return _posTransactionNumber; }
            set { _posTransactionNumber = value.Trim(); }
        }

        public string Xml
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }

        private string GetXmlData()
        {
            XmlDocument dataXml = new XmlDocument();
            dataXml.AppendChild(dataXml.CreateElement(__XMLROOTNODENAME));
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_AMOUNT));
            // The "R" format with the invariant culture writes a value that parses back to the
            // same double and always uses a dot, so 12.5 is written as 12.5 in any locale.
            dataXml[__XMLROOTNODENAME][__ELEMENT_AMOUNT].InnerText                          = Amount.ToString("R", CultureInfo.InvariantCulture);
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_CARDNUMBER));
            dataXml[__XMLROOTNODENAME][__ELEMENT_CARDNUMBER].InnerText                      = CardNumber;
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_EXPIRATIONDATE));
            // Only the date part is kept, formatted with the current culture, and LoadXmlData
            // reads it with DateTime.Parse under the current culture, so both ends must use the
            // same culture for the value to survive.
            dataXml[__XMLROOTNODENAME][__ELEMENT_EXPIRATIONDATE].InnerText                  = (ExpirationDate == null) ? string.Empty : ExpirationDate.Value.Date.ToString();
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_RENVOLIATRANSACTIONNUMBER));
            dataXml[__XMLROOTNODENAME][__ELEMENT_RENVOLIATRANSACTIONNUMBER].InnerText     = RenvoliaTransactionNumber;
            dataXml[__XMLROOTNODENAME].AppendChild(dataXml.CreateElement(__ELEMENT_POSTRANSACTIONNUMBER));
            dataXml[__XMLROOTNODENAME][__ELEMENT_POSTRANSACTIONNUMBER].InnerText            = POSTransactionNumber;

            return dataXml.InnerXml;
        }

        /// <summary>
        /// Loads into the existing instance, so an element that is absent leaves its property at
        /// the current value; any exception is replaced by a generic "Invalid XML for Gift Card"
        /// exception.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                XmlDocument dataXml = new XmlDocument();
                dataXml.InnerXml = xmlData;
                if (dataXml[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_AMOUNT] != null)
                {
                    Amount = Convert.ToDouble(dataXml[__XMLROOTNODENAME][__ELEMENT_AMOUNT].InnerText, CultureInfo.InvariantCulture);
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_CARDNUMBER] != null)
                {
                    CardNumber = dataXml[__XMLROOTNODENAME][__ELEMENT_CARDNUMBER].InnerText;
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_EXPIRATIONDATE] != null && !string.IsNullOrEmpty(dataXml[__XMLROOTNODENAME][__ELEMENT_EXPIRATIONDATE].InnerText))
                {
                    ExpirationDate = DateTime.Parse(dataXml[__XMLROOTNODENAME][__ELEMENT_EXPIRATIONDATE].InnerText);
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_RENVOLIATRANSACTIONNUMBER] != null)
                {
                    RenvoliaTransactionNumber = dataXml[__XMLROOTNODENAME][__ELEMENT_RENVOLIATRANSACTIONNUMBER].InnerText;
                }

                if (dataXml[__XMLROOTNODENAME][__ELEMENT_POSTRANSACTIONNUMBER] != null)
                {
                    POSTransactionNumber = dataXml[__XMLROOTNODENAME][__ELEMENT_POSTRANSACTIONNUMBER].InnerText;
                }
            }
            catch (Exception)
            {
                throw new Exception("Invalid XML for Gift Card");
            }
        }
    }
}
