/*
 * Turns a client's licence record into billing invoices. It builds one standard invoice for the
 * client's active non-seasonal locations and one invoice for each qualifying active seasonal
 * location. Each invoice holds a header line per location, priced lines and descriptive trailer
 * lines. GenerateInvoicing first works out the billing window and the unit prices: the client's
 * own non-zero prices win over the bill-to client's, and those win over the class defaults. It
 * then fills each invoice according to whether the licence is new, renewed or updated, using
 * originalClient as the previous state so that updates charge only what was added. Failures inside
 * a location are logged and that location is skipped, and the finished invoices come back in the
 * ReturnObject of a GenericResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.extensions;

namespace ca.renvolia.SynoRex.Finance
{
    /// <summary>
    /// Holds the default prices, the billing enums and the invoice generator. It has no static
    /// fields, so every input reaches the method through its parameters and nothing carries over
    /// between calls.
    /// </summary>
    public static class FinanceGlobal
    {
        #region Constants

        /// <summary>
        /// Fallback monthly rates. A price is taken from here only when the client, and for
        /// non-direct billing the bill-to client, both leave that price at zero. The line
        /// descriptions quote the credit/debit rate per terminal per month and the module rates per
        /// month.
        /// </summary>
        public const double __DEFAULTPRICE_CRDB = 7.5;
        public const double __DEFAULTPRICE_GIFTCARD = 5;
        public const double __DEFAULTPRICE_RENVOLIAGIFTCARD = 5;
        public const double __DEFAULTPRICE_LOYALTY = 5;
        public const double __DEFAULTPRICE_COUPON = 5;

        #endregion

        #region Enumerators

        /// <summary>
        /// Chosen by the caller. It decides how many months are billed and which locations are
        /// charged. It also sets the Invoice purpose: New becomes NewLicense, Renewal stays Renewal
        /// and Update becomes LicenseChange.
        /// </summary>
        public enum InvoicingType
        {
            New,
            Renewal,
            Update
        }

        /// <summary>
        /// Each value is a number of months and is cast to int in the date arithmetic and the month
        /// counts, so Quarterly shifts dates and bills by 3 months. Undefined is 0, which makes
        /// those offsets and counts zero.
        /// </summary>
        public enum BillingCycles
        {
            Undefined=0,
            Annual=12,
            SemiAnnual=6,
            Quarterly=3,
            Monthly=1
        }

        /// <summary>
        /// Bit flags that select which invoices to build, so STANDARD | SEASONAL builds both kinds.
        /// UNDEFINED (0) passes neither HasFlag check below, so calling with the default argument
        /// returns an empty invoice list.
        /// </summary>
        [Flags]
        public enum InvoiceLocationTypes
        {
            UNDEFINED = 0,
            STANDARD = 1,
            SEASONAL = 2
        }

        #endregion

        /// <summary>
        /// client is the current state and originalClient the state before editing, which is read
        /// for Update and for the seasonal comparisons. billToClient supplies prices, company name,
        /// GL account and terms when they are set. invoiceDate only fills InvoiceDate; the month
        /// counting and the expiry checks read DateTime.Now instead.
        /// </summary>
        public static GenericResult GenerateInvoicing(FinanceGlobal.InvoicingType invoicingType, RenvoliaClient client, RenvoliaClient originalClient, RenvoliaClient billToClient, string username, DateTime? invoiceDate = null, InvoiceLocationTypes locationTypes = InvoiceLocationTypes.UNDEFINED, List<string> seasonalLocationIdsForRenewal = null)
        {
            GenericResult result = new GenericResult();
            List<Invoice> invoices = new List<Invoice>();

            DateTime now = invoiceDate.HasValue ? invoiceDate.Value : DateTime.Now.Date;
            // Gives the start of the current billing period: the day after expiry, moved back by
            // one billing cycle for an existing client or by the whole licence period for a new
            // one. Example: a quarterly client expiring on the last day of month M starts on the
            // first day of month M-2, since the first of M+1 minus 3 months is the first of M-2.
            DateTime invoiceStartDate = !client.IsNew ? (client.LicenseExpirationDate.AddDays(1)).AddMonths(((int)client.BillingCycle * -1))
                       : (client.LicenseExpirationDate.AddDays(1)).AddMonths(((int)(client.LicensePeriod * -1)));

            // The month count applied to every priced standard line. It stays 0 unless a branch
            // below sets it, and the seasonal block later overwrites it for each location.
            int invoiceMonths = 0;
            if (client.BillingCycle == FinanceGlobal.BillingCycles.Monthly)
            {
                if (client.DeferredBilling)
                {
                    // Deferred monthly billing starts from the first of the current calendar month
                    // instead of the start derived from expiry.
                    invoiceStartDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                }
            }

            // Unit prices are resolved in three layers: the defaults, then the bill-to client's
            // non-zero prices, then the client's own non-zero prices. A zero therefore means not
            // set, and the client always has the last word.
            double creditDebitPrice = __DEFAULTPRICE_CRDB;
            double couponPrice = __DEFAULTPRICE_COUPON;
            double giftCardPrice = __DEFAULTPRICE_GIFTCARD;
            double renvoliaGiftCardPrice = __DEFAULTPRICE_RENVOLIAGIFTCARD;

            if (billToClient != null)
            {
                // A direct-billed client pays for itself, so the bill-to client's prices are
                // skipped, but the client's own overrides below still apply.
                if (!client.DirectBilling)
                {
                    if (billToClient.DebitCreditLicensePrice != 0)
                        creditDebitPrice = Convert.ToDouble(billToClient.DebitCreditLicensePrice);

                    if (billToClient.CouponLicensePrice != 0)
                        couponPrice = Convert.ToDouble(billToClient.CouponLicensePrice);

                    if (billToClient.GiftCardLicensePrice != 0)
                        giftCardPrice = Convert.ToDouble(billToClient.GiftCardLicensePrice);

                    if (billToClient.RenvoliaGiftCardLicensePrice != 0)
                        renvoliaGiftCardPrice = Convert.ToDouble(billToClient.RenvoliaGiftCardLicensePrice);
                }
            }

            /* Now check the client to see if we need to override anything */
            if (client.DebitCreditLicensePrice != 0)
                creditDebitPrice = Convert.ToDouble(client.DebitCreditLicensePrice);

            if (client.CouponLicensePrice != 0)
                couponPrice = Convert.ToDouble(client.CouponLicensePrice);

            if (client.GiftCardLicensePrice != 0)
                giftCardPrice = Convert.ToDouble(client.GiftCardLicensePrice);

            if (client.RenvoliaGiftCardLicensePrice != 0)
                renvoliaGiftCardPrice = Convert.ToDouble(client.RenvoliaGiftCardLicensePrice);
            
            // The standard invoice gathers every qualifying non-seasonal location into one
            // invoice. It is added to the result only if at least one line item was written.
            if (locationTypes.HasFlag(InvoiceLocationTypes.STANDARD))
            {
                Invoice standardInvoice = new Invoice();
                standardInvoice.InvoiceDate = now;
                // New and Renewal list every active non-seasonal location. Update lists only the
                // new or changed ones. The ids are joined with a comma and a space.
                if (invoicingType == FinanceGlobal.InvoicingType.New || invoicingType == FinanceGlobal.InvoicingType.Renewal)
                    standardInvoice.AffectedLocationIds = string.Join(", ", client.Locations.Where(x => !x.IsSeasonalLocation && x.IsActive).Select(x => x.LocationId));
                else
                    standardInvoice.AffectedLocationIds = string.Join(", ", client.Locations.Where(x => (x.HasChanges || x.IsNew) && !x.IsSeasonalLocation && x.IsActive).Select(x => x.LocationId));

                // Direct billing names the client as payer and flags the invoice for the merchant
                // bill amount set at the end of the method. Otherwise the explicit bill-to id is
                // used, falling back to the dealer id, and the company name is empty when no
                // billToClient was passed.
                if (client.DirectBilling)
                {
                    standardInvoice.BillToClientId = client.ClientId;
                    standardInvoice.BillToCompanyName = client.ClientName;
                    standardInvoice.GenerateDirectBillingMerchantBill = true;
                }
                else
                {
                    standardInvoice.BillToClientId = !string.IsNullOrWhiteSpace(client.BillToClientId) ? client.BillToClientId : client.DealerClientId;
                    standardInvoice.BillToCompanyName = (billToClient != null) ? billToClient.ClientName : String.Empty;
                }
                standardInvoice.ClientCompanyName = client.ClientName;
                standardInvoice.ClientId = client.ClientId;
                standardInvoice.CreatedBy = username;
                standardInvoice.UpdatedBy = username;
                // The GL account prefers the bill-to client's value, while the terms below prefer
                // the client's own. Each field is left unset when both sources are blank or
                // whitespace.
                if (billToClient != null && !string.IsNullOrWhiteSpace(billToClient.QuickBooksGLAccount))
                    standardInvoice.QuickBooksGLAccount = billToClient.QuickBooksGLAccount;
                else if (!string.IsNullOrWhiteSpace(client.QuickBooksGLAccount))
                    standardInvoice.QuickBooksGLAccount = client.QuickBooksGLAccount;

                if (!string.IsNullOrWhiteSpace(client.PaymentTerms))
                    standardInvoice.Terms = client.PaymentTerms;
                else if (billToClient != null && !string.IsNullOrWhiteSpace(billToClient.PaymentTerms))
                    standardInvoice.Terms = billToClient.PaymentTerms;

                switch (invoicingType)
                {
                    case InvoicingType.New:
                        standardInvoice.InvoicePurpose = Invoice.InvoicePurposes.NewLicense;
                        break;
                    case InvoicingType.Renewal:
                        standardInvoice.InvoicePurpose = Invoice.InvoicePurposes.Renewal;
                        break;
                    case InvoicingType.Update:
                        standardInvoice.InvoicePurpose = Invoice.InvoicePurposes.LicenseChange;
                        break;
                }

                // MinValue means no period start has been found yet. The month-counting loops set
                // it to the first month they count, and the period trailer line prints it.
                DateTime invoiceExtensionDate = DateTime.MinValue;

                if (invoicingType == FinanceGlobal.InvoicingType.New || invoicingType == FinanceGlobal.InvoicingType.Renewal)
                {
                    // Default billing length: the full licence period for a new client and one
                    // billing cycle for an existing client.
                    invoiceMonths = (client.IsNew) ? (int)client.LicensePeriod : (int)client.BillingCycle;

                    if (!client.IsNew)
                    {
                        // True when the current cycle has already begun, meaning expiry minus one
                        // cycle lies in the past. In that case only the remaining whole months are
                        // billed instead of a full cycle.
                        if (client.LicenseExpirationDate.AddMonths(((int)(client.BillingCycle) * -1)) < DateTime.Now)
                        {
                            invoiceMonths = 0;
                            System.DateTime startingDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                            bool isFirstIteration = true, firstIterationSkip = true;
                            // Deferred or monthly clients are charged exactly one month here, and
                            // the period start stays at MinValue.
                            if (client.DeferredBilling == true || client.BillingCycle == FinanceGlobal.BillingCycles.Monthly)
                            {
                                invoiceMonths = 1;
                            }
                            else
                            {
                                // Counts the first-of-month dates that come after the current
                                // month's first and fall before expiry; the first pass never
                                // counts because firstIterationSkip is always true. Example: a run
                                // in mid month M with expiry on the last day of M+3 counts M+1,
                                // M+2 and M+3, giving 3 months and a period start on the first of
                                // M+1. An expiry before next month's first gives 0 months.
                                do
                                {
                                    if (!isFirstIteration || (isFirstIteration && !firstIterationSkip))
                                    {
                                        invoiceMonths++;
                                        if (invoiceExtensionDate == DateTime.MinValue)
                                            invoiceExtensionDate = startingDate;
                                    }
                                    startingDate = startingDate.AddMonths(1);
                                    isFirstIteration = false;
                                } while (startingDate < client.LicenseExpirationDate);
                            }
                        }
                        else
                        {
                            // The cycle has not begun yet, so the full cycle is billed from its
                            // computed start.
                            invoiceExtensionDate = invoiceStartDate;
                        }
                    }
                    else
                    {
                        invoiceExtensionDate = invoiceStartDate;
                    }

                    // Each priced line sets Cost to the unit rate times invoiceMonths and passes
                    // the terminal count separately as Quantity; CalculateTotal combines them.
                    foreach (RenvoliaClientLocation location in client.Locations.Where(x => !x.IsSeasonalLocation && x.IsActive))
                    {
                        int locationTerminalLicenses = 0;
                        // A non-zero per-location override replaces the resolved credit/debit rate
                        // for this location only.
                        double creditDebitMonthlyPrice = creditDebitPrice;

                        if (location.CreditDebitPriceOverride != 0)
                            creditDebitMonthlyPrice = location.CreditDebitPriceOverride;

                        // Deferred billing charges the terminals actually used rather than the
                        // licensed count.
                        if (!client.DeferredBilling)
                            locationTerminalLicenses = location.TerminalLicenses;
                        else
                            locationTerminalLicenses = location.TerminalLicensesUsed;

                        // A location with no terminals and no module enabled gets no lines at all.
                        // Otherwise a header line with no cost names it, and "Terminal" becomes
                        // plural only when the count is above one.
                        if (locationTerminalLicenses != 0 || location.CouponModuleEnabled || location.GiftCardModuleEnabled || location.LoyaltyCardModuleEnabled || location.RenvoliaGiftCardModuleEnabled)
                        {
                            standardInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("Location {0} - {1} Terminal{2}", location.LocationId, locationTerminalLicenses, (locationTerminalLicenses > 1) ? "s" : String.Empty)
                            });

                            // With a resolved rate of 7.5 and 3 months, Cost is 22.5 and Quantity
                            // holds the terminal count.
                            if (locationTerminalLicenses > 0)
                            {
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = Convert.ToDouble(creditDebitMonthlyPrice * invoiceMonths),
                                    Description = String.Format("Debit & Credit Services (${0}/month per terminal)", creditDebitMonthlyPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = locationTerminalLicenses
                                });
                            }

                            // The coupon is a flat monthly rate per location with quantity 1. For
                            // example, 5 × 12 months gives 60.
                            if (location.CouponModuleEnabled)
                            {
                                // Create Standard Line Item
                                double coupon = Convert.ToDouble(couponPrice * (double)invoiceMonths);
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = coupon,
                                    Description = String.Format("Coupon Services (${0}/month)", couponPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = 1
                                });
                            }

                            if (location.GiftCardModuleEnabled
                                || location.RenvoliaGiftCardModuleEnabled)
                            {
                                // The Renvolia gift card service includes the plain gift card, so
                                // its rate is the sum of both prices, for example 5 + 5 = 10 a
                                // month. Only one of the two lines is ever added.
                                if (location.RenvoliaGiftCardModuleEnabled)
                                {
                                    double RenvoliaGiftCard = Convert.ToDouble(giftCardPrice + renvoliaGiftCardPrice);
                                    double RenvoliaGiftCards = Convert.ToDouble(RenvoliaGiftCard * invoiceMonths);

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = RenvoliaGiftCards,
                                        Description = String.Format("Renvolia Gift Card Services (${0}/month)", RenvoliaGiftCard.ToString("N2")),
                                        Item = "Gift Card Service:Renvolia",
                                        Quantity = 1
                                    });
                                }
                                else if (location.GiftCardModuleEnabled)
                                {
                                    // The plain gift card is billed at its own rate only, for
                                    // example 5 × 3 months = 15.
                                    double giftCard = Convert.ToDouble(giftCardPrice * invoiceMonths);

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = giftCard,
                                        Description = String.Format("Gift Card Services (${0}/month)", giftCardPrice.ToString("N2")),
                                        Item = "Gift Card Service:Gift Card",
                                        Quantity = 1
                                    });
                                }
                            }
                        }
                    }
                }
                else if (invoicingType == FinanceGlobal.InvoicingType.Update)
                {
                    // Update bills only the months left in the current licence. It uses the same
                    // counting loop as renewal but without the one-month shortcut for deferred or
                    // monthly clients. For a new client, or one whose licence has already expired,
                    // invoiceMonths keeps its initial 0, so the lines below carry a cost of 0.
                    if (!client.IsNew)
                    {
                        if (client.LicenseExpirationDate > DateTime.Now)
                        {
                            invoiceMonths = 0;
                            System.DateTime startingDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                            bool isFirstIteration = true, firstIterationSkip = true;
                            do
                            {
                                if (!isFirstIteration || (isFirstIteration && !firstIterationSkip))
                                {
                                    invoiceMonths++;
                                    if (invoiceExtensionDate == DateTime.MinValue)
                                        invoiceExtensionDate = startingDate;
                                }
                                startingDate = startingDate.AddMonths(1);
                                isFirstIteration = false;
                            } while (startingDate < client.LicenseExpirationDate);
                        }
                    }

                    // Existing locations that changed are compared with the matching location in
                    // originalClient, and only increases are billed. Fewer terminals, or a module
                    // switched off, write no lines.
                    foreach (RenvoliaClientLocation changedLocation in client.Locations.Where(x => x.HasChanges && !x.IsNew && !x.IsSeasonalLocation && x.IsActive))
                    {
                        try
                        {
                            // If originalClient is null or has no location with this id, the next
                            // line throws before anything is added. The catch then logs it and the
                            // location is skipped.
                            RenvoliaClientLocation originalLocation = originalClient.Locations.FirstOrDefault(x => x.LocationId == changedLocation.LocationId);
                            // Example: 2 terminals before and 5 now gives a difference of 3. The
                            // header shows "(3 New)" and the credit/debit line is billed with
                            // Quantity 3.
                            int terminalDifference = changedLocation.TerminalLicenses - originalLocation.TerminalLicenses;
                            // A module counts as changed only when it goes from off to on.
                            bool couponChanged = changedLocation.CouponModuleEnabled == true && originalLocation.CouponModuleEnabled == false;
                            bool giftCardChanged = changedLocation.GiftCardModuleEnabled == true && originalLocation.GiftCardModuleEnabled == false;
                            bool loyaltyChanged = changedLocation.LoyaltyCardModuleEnabled == true && originalLocation.LoyaltyCardModuleEnabled == false;
                            bool renvoliaGiftCardChanged = changedLocation.RenvoliaGiftCardModuleEnabled == true && originalLocation.RenvoliaGiftCardModuleEnabled == false;

                            if (terminalDifference <= 0 && !couponChanged && !giftCardChanged && !loyaltyChanged && !renvoliaGiftCardChanged)
                                continue;

                            double creditDebitMonthlyPrice = creditDebitPrice;
                            if (changedLocation.CreditDebitPriceOverride != 0)
                                creditDebitMonthlyPrice = changedLocation.CreditDebitPriceOverride;

                            // The header shows the new total terminal count, followed by the
                            // number added in brackets when that number is positive.
                            standardInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("Location {0} - {1} Terminal{2}{3}", changedLocation.LocationId, changedLocation.TerminalLicenses, (changedLocation.TerminalLicenses > 1) ? "s" : String.Empty, (terminalDifference > 0) ? String.Format(" ({0} New)", terminalDifference) : String.Empty)
                            });

                            if (terminalDifference > 0)
                            {
                                // Create Standard Line Item
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = Convert.ToDouble(creditDebitMonthlyPrice * invoiceMonths),
                                    Description = String.Format("Debit & Credit Services (${0}/month per terminal)", creditDebitMonthlyPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = terminalDifference
                                });
                            }

                            if (couponChanged)
                            {
                                // The coupon is billed for the remaining months only, at the
                                // resolved client rate.
                                double coupon = Convert.ToDouble(couponPrice * invoiceMonths);

                                // Create Standard Line Item
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = coupon,
                                    Description = String.Format("Coupon Services (${0}/month)", couponPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = 1
                                });
                            }

                            if (renvoliaGiftCardChanged || giftCardChanged)
                            {
                                if (renvoliaGiftCardChanged)
                                {
                                    // As in the New and Renewal path, the Renvolia line takes
                                    // precedence when both gift card flags turned on, so one gift
                                    // card line is written.
                                    double RenvoliaGiftCard = Convert.ToDouble(giftCardPrice + renvoliaGiftCardPrice);
                                    double RenvoliaGiftCards = RenvoliaGiftCard * invoiceMonths;

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = RenvoliaGiftCards,
                                        Description = String.Format("Renvolia Gift Card Services (${0}/month)", RenvoliaGiftCard.ToString("N2")),
                                        Item = "Gift Card Service:Renvolia",
                                        Quantity = 1
                                    });
                                }
                                else if (giftCardChanged)
                                {
                                    double giftCard = Convert.ToDouble(giftCardPrice * invoiceMonths);

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = giftCard,
                                        Description = String.Format("Gift Card Services (${0}/month)", giftCardPrice.ToString("N2")),
                                        Item = "Gift Card Service:Gift Card",
                                        Quantity = 1
                                    });
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Logging here keeps one bad location from stopping the rest of the
                            // standard invoice. Any lines already added for that location stay on
                            // the invoice.
                            GlobalUtils.WriteLogEntry(ex);
                        }
                    }

                    // New locations have no previous state, so all their terminals and enabled
                    // modules are billed as additions. Their header has no "(n New)" suffix.
                    foreach (RenvoliaClientLocation changedLocation in client.Locations.Where(x => x.IsNew && !x.IsSeasonalLocation && x.IsActive))
                    {
                        try
                        {
                            int terminalDifference = changedLocation.TerminalLicenses;
                            bool couponChanged = changedLocation.CouponModuleEnabled;
                            bool giftCardChanged = changedLocation.GiftCardModuleEnabled;
                            bool loyaltyChanged = changedLocation.LoyaltyCardModuleEnabled;
                            bool renvoliaGiftCardChanged = changedLocation.RenvoliaGiftCardModuleEnabled;

                            if (terminalDifference <= 0 && !couponChanged && !giftCardChanged && !loyaltyChanged && !renvoliaGiftCardChanged)
                                continue;

                            double creditDebitMonthlyPrice = creditDebitPrice;
                            if (changedLocation.CreditDebitPriceOverride != 0)
                                creditDebitMonthlyPrice = changedLocation.CreditDebitPriceOverride;

                            standardInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("Location {0} - {1} Terminal{2}", changedLocation.LocationId, changedLocation.TerminalLicenses, (changedLocation.TerminalLicenses > 1) ? "s" : String.Empty)
                            });

                            // Quantity is the full terminal count, which equals terminalDifference
                            // for a new location.
                            if (terminalDifference > 0)
                            {
                                // Create Standard Line Item
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = Convert.ToDouble(creditDebitMonthlyPrice * invoiceMonths),
                                    Description = String.Format("Debit & Credit Services (${0}/month per terminal)", creditDebitMonthlyPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = changedLocation.TerminalLicenses
                                });
                            }

                            if (couponChanged)
                            {
                                double coupon = Convert.ToDouble(couponPrice * invoiceMonths);

                                // Create Standard Line Item
                                standardInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = coupon,
                                    Description = String.Format("Coupon Services (${0}/month)", couponPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = 1
                                });
                            }

                            if (renvoliaGiftCardChanged || giftCardChanged)
                            {
                                if (renvoliaGiftCardChanged)
                                {
                                    double RenvoliaGiftCard = Convert.ToDouble(giftCardPrice + renvoliaGiftCardPrice);
                                    double RenvoliaGiftCards = RenvoliaGiftCard * invoiceMonths;

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = RenvoliaGiftCards,
                                        Description = String.Format("Renvolia Gift Card Services (${0}/month)", RenvoliaGiftCard.ToString("N2")),
                                        Item = "Gift Card Service:Renvolia",
                                        Quantity = 1
                                    });
                                }
                                else if (giftCardChanged)
                                {
                                    double giftCard = Convert.ToDouble(giftCardPrice * invoiceMonths);

                                    // Create Standard Line Item
                                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = giftCard,
                                        Description = String.Format("Gift Card Services (${0}/month)", giftCardPrice.ToString("N2")),
                                        Item = "Gift Card Service:Gift Card",
                                        Quantity = 1
                                    });
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            GlobalUtils.WriteLogEntry(ex);
                        }
                    }
                }

                // CalculateTotal runs before the trailer lines are appended, so it sees only the
                // location headers and the priced lines. The trailer lines carry no Cost and only
                // describe the invoice.
                if (standardInvoice.LineItems.Count > 0)
                {
                    standardInvoice.CalculateTotal();

                    // Blank spacer line, followed by a line with the client name.
                    standardInvoice.LineItems.Add(new InvoiceLineItem());
                    standardInvoice.LineItems.Add(new InvoiceLineItem() { Description = client.ClientName });

                    // Cycle-billed clients get a period line running from the period start to the
                    // licence expiry. Deferred clients get the previous calendar month. Monthly
                    // clients that are not deferred get no period line.
                    if (!client.DeferredBilling && client.BillingCycle != FinanceGlobal.BillingCycles.Monthly)
                    {
                        if (invoiceExtensionDate == DateTime.MinValue)
                            invoiceExtensionDate = new DateTime(invoiceExtensionDate.Year, invoiceExtensionDate.Month, 1);

                        standardInvoice.LineItems.Add(new InvoiceLineItem()
                        {
                            Description = String.Format("{0} - {1}", invoiceExtensionDate.ToString("MMMM d, yyyy"), client.LicenseExpirationDate.ToString("MMMM d, yyyy"))
                        });
                    }
                    else if(client.DeferredBilling)
                    {
                        // NextBillingDate must have a value here. A null throws
                        // InvalidOperationException, which is outside any try and leaves the
                        // method. With NextBillingDate on the first of a month, the line covers
                        // the whole previous month; the end is one second before midnight and
                        // prints as that month's last day.
                        DateTime lastBillingDate = client.NextBillingDate.Value.AddMonths(-1);
                        DateTime lastBillingDateEndOfMonth = lastBillingDate.AddMonths(1).AddSeconds(-1);
                        standardInvoice.LineItems.Add(new InvoiceLineItem()
                        {
                            Description = String.Format("{0} - {1}", lastBillingDate.ToString("MMMM d, yyyy"), lastBillingDateEndOfMonth.ToString("MMMM d, yyyy"))
                        });
                    }

                    // Records the month count used for every priced line on this invoice.
                    standardInvoice.LineItems.Add(new InvoiceLineItem()
                    {
                        Description = String.Format("Total Months Billed: {0}", invoiceMonths)
                    });

                    invoices.Add(standardInvoice);
                }
            }

            // Each seasonal location gets its own invoice, priced by its own season length and
            // monthly rate instead of the client's billing cycle.
            if (locationTypes.HasFlag(InvoiceLocationTypes.SEASONAL))
            {
                // Candidates are active seasonal locations that are new, changed, or listed for
                // renewal, with the list matched ignoring case.
                foreach (RenvoliaClientLocation seasonalLocation in client.Locations.Where(x => x.IsSeasonalLocation && x.IsActive && (x.IsNew || x.HasChanges || (seasonalLocationIdsForRenewal != null && seasonalLocationIdsForRenewal.Any(y => y.Equals(x.LocationId, StringComparison.InvariantCultureIgnoreCase))))))
                {
                    // When a list is given, only listed locations go on, and this test compares
                    // case-sensitively. An id listed in a different case therefore passes the
                    // filter above but stops here. With no list, every new or changed seasonal
                    // location goes on.
                    if(seasonalLocationIdsForRenewal == null || seasonalLocationIdsForRenewal.Any(x => x.Equals(seasonalLocation.LocationId)))
                    {
                        // Any exception while building this invoice, such as a null season date,
                        // is logged and that location's invoice is dropped. The remaining seasonal
                        // locations still run.
                        try
                        {
                            Invoice seasonalInvoice = new Invoice();
                            seasonalInvoice.InvoiceDate = now;
                            seasonalInvoice.AffectedLocationIds = seasonalLocation.LocationId;

                            if (client.DirectBilling)
                            {
                                seasonalInvoice.BillToClientId = client.ClientId;
                                seasonalInvoice.BillToCompanyName = client.ClientName;
                                seasonalInvoice.GenerateDirectBillingMerchantBill = true;
                            }
                            else
                            {
                                seasonalInvoice.BillToClientId = !string.IsNullOrWhiteSpace(client.BillToClientId) ? client.BillToClientId : client.DealerClientId;
                                seasonalInvoice.BillToCompanyName = (billToClient != null) ? billToClient.ClientName : String.Empty;
                            }
                            seasonalInvoice.ClientCompanyName = client.ClientName;
                            seasonalInvoice.ClientId = client.ClientId;
                            seasonalInvoice.CreatedBy = username;
                            seasonalInvoice.UpdatedBy = username;
                            if (billToClient != null && !string.IsNullOrWhiteSpace(billToClient.QuickBooksGLAccount))
                                seasonalInvoice.QuickBooksGLAccount = billToClient.QuickBooksGLAccount;
                            else if (!string.IsNullOrWhiteSpace(client.QuickBooksGLAccount))
                                seasonalInvoice.QuickBooksGLAccount = client.QuickBooksGLAccount;

                            if (!string.IsNullOrWhiteSpace(client.PaymentTerms))
                                seasonalInvoice.Terms = client.PaymentTerms;
                            else if (billToClient != null && !string.IsNullOrWhiteSpace(billToClient.PaymentTerms))
                                seasonalInvoice.Terms = billToClient.PaymentTerms;

                            switch (invoicingType)
                            {
                                case InvoicingType.New:
                                    seasonalInvoice.InvoicePurpose = Invoice.InvoicePurposes.NewLicense;
                                    break;
                                case InvoicingType.Renewal:
                                    seasonalInvoice.InvoicePurpose = Invoice.InvoicePurposes.Renewal;
                                    break;
                                case InvoicingType.Update:
                                    seasonalInvoice.InvoicePurpose = Invoice.InvoicePurposes.LicenseChange;
                                    break;
                            }

                            // From here on the shared month variable holds this location's season
                            // length and is printed in its trailer. The standard invoice is
                            // already finished, so it is unaffected.
                            invoiceMonths = seasonalLocation.SeasonalNumberOfMonths;

                            RenvoliaClientLocation originalSeasonalLocation = null;

                            int seasonalTerminalLicenses = 0;
                            bool seasonalCouponEnabled = false;
                            bool seasonalGiftCardEnabled = false;
                            bool seasonalLoyaltyEnabled = false;
                            bool seasonalPGiftCardEnabled = false;
                            // The location's previous state is the baseline. Without
                            // originalClient, or without a matching location, the baseline is zero
                            // terminals and no modules, so everything counts as added.
                            if(originalClient != null)
                            {
                                originalSeasonalLocation = originalClient.Locations.FirstOrDefault(x => x.LocationId == seasonalLocation.LocationId);
                                if (originalSeasonalLocation != null)
                                {
                                    seasonalTerminalLicenses = originalSeasonalLocation.TerminalLicenses;
                                    seasonalCouponEnabled = originalSeasonalLocation.CouponModuleEnabled;
                                    seasonalGiftCardEnabled = originalSeasonalLocation.GiftCardModuleEnabled;
                                    seasonalLoyaltyEnabled = originalSeasonalLocation.LoyaltyCardModuleEnabled;
                                    seasonalPGiftCardEnabled = originalSeasonalLocation.RenvoliaGiftCardModuleEnabled;
                                }
                                else
                                {
                                    seasonalTerminalLicenses = 0;
                                    seasonalCouponEnabled = false;
                                    seasonalGiftCardEnabled = false;
                                    seasonalLoyaltyEnabled = false;
                                    seasonalPGiftCardEnabled = false;
                                }
                            }

                            // A renewal or a new location is billed in full; otherwise only
                            // increases count, as in the standard Update path. The difference only
                            // decides whether a line is written. The seasonal credit/debit line
                            // below always uses the full terminal count as its Quantity.
                            int terminalDifference = ((invoicingType == InvoicingType.Renewal || seasonalLocation.IsNew) ? seasonalLocation.TerminalLicenses : seasonalLocation.TerminalLicenses - seasonalTerminalLicenses);
                            bool couponChanged = (invoicingType == InvoicingType.Renewal || seasonalLocation.IsNew) ? seasonalLocation.CouponModuleEnabled : (seasonalLocation.CouponModuleEnabled == true && seasonalCouponEnabled == false);
                            bool giftCardChanged = (invoicingType == InvoicingType.Renewal || seasonalLocation.IsNew) ? seasonalLocation.GiftCardModuleEnabled : (seasonalLocation.GiftCardModuleEnabled == true && seasonalGiftCardEnabled == false);
                            bool loyaltyChanged = (invoicingType == InvoicingType.Renewal || seasonalLocation.IsNew) ? seasonalLocation.LoyaltyCardModuleEnabled : (seasonalLocation.LoyaltyCardModuleEnabled == true && seasonalLoyaltyEnabled == false);
                            bool renvoliaGiftCardChanged = (invoicingType == InvoicingType.Renewal || seasonalLocation.IsNew) ? seasonalLocation.RenvoliaGiftCardModuleEnabled : (seasonalLocation.RenvoliaGiftCardModuleEnabled == true && seasonalPGiftCardEnabled == false);

                            bool durationChanged = false;
                            int monthDifference = 0;
                            // A season extension is checked only when there is an original
                            // location and the new season starts before the original one ends. A
                            // null date on either side makes this comparison false.
                            if(originalSeasonalLocation != null && seasonalLocation.SeasonalEffectiveDate < originalSeasonalLocation.SeasonalExpirationDate)
                            {
                                if(!seasonalLocation.SeasonalEffectiveDate.Equals(originalSeasonalLocation.SeasonalEffectiveDate) || !seasonalLocation.SeasonalExpirationDate.Equals(originalSeasonalLocation.SeasonalExpirationDate))
                                {
                                    // Both month counts come from SpanningMonths over the new
                                    // season and the original season. Only a positive difference,
                                    // meaning a longer season, is billed; for example 7 months
                                    // against 5 gives 2.
                                    monthDifference = seasonalLocation.SeasonalEffectiveDate.SpanningMonths(seasonalLocation.SeasonalExpirationDate) - originalSeasonalLocation.SeasonalEffectiveDate.SpanningMonths(originalSeasonalLocation.SeasonalExpirationDate);
                                    durationChanged = monthDifference > 0;
                                }
                            }

                            // If nothing was added, enabled or extended, this location gets no
                            // invoice.
                            if (terminalDifference <= 0 && !couponChanged && !giftCardChanged && !loyaltyChanged && !renvoliaGiftCardChanged && !durationChanged)
                                continue;

                            seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("Seasonal Location {0} - {1} Terminal{2}", seasonalLocation.LocationId, seasonalLocation.TerminalLicenses, (seasonalLocation.TerminalLicenses > 1) ? "s" : String.Empty)
                            });

                            if(durationChanged)
                            {
                                // The extension charges only the added months at the location's
                                // seasonal rate, for example 12.00 × 2 = 24.00. The product is
                                // computed in decimal and then converted to double.
                                double extensionCost = Convert.ToDouble(seasonalLocation.SeasonalMonthlyPrice * (decimal)monthDifference);
                                seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = extensionCost,
                                    Description = String.Format("Debit & Credit Seasonal Services Extension (${0}/month per terminal)", seasonalLocation.SeasonalMonthlyPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = seasonalLocation.TerminalLicenses
                                });
                            }

                            if (terminalDifference > 0)
                            {
                                // Seasonal terminals are priced at the location's
                                // SeasonalMonthlyPrice for the whole season, not at the resolved
                                // credit/debit rate or its per-location override.
                                double extensionCost = Convert.ToDouble(seasonalLocation.SeasonalMonthlyPrice * (decimal)seasonalLocation.SeasonalNumberOfMonths);
                                seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = extensionCost,
                                    Description = String.Format("Debit & Credit Seasonal Services (${0}/month per terminal)", seasonalLocation.SeasonalMonthlyPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = seasonalLocation.TerminalLicenses
                                });
                            }

                            if (couponChanged)
                            {
                                // Coupon and gift card lines use the resolved client prices
                                // multiplied by the season length.
                                double extensionCost = Convert.ToDouble(couponPrice * (double)seasonalLocation.SeasonalNumberOfMonths);
                                seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                                {
                                    Cost = extensionCost,
                                    Description = String.Format("Coupon Services (${0}/month)", couponPrice.ToString("N2")),
                                    Item = "Debit/Credit",
                                    Quantity = 1
                                });
                            }

                            if (renvoliaGiftCardChanged || giftCardChanged)
                            {
                                if (renvoliaGiftCardChanged)
                                {
                                    // Uses the same combined rate as in the standard path, for
                                    // example (5 + 5) × 4 months = 40.
                                    double extensionRate = Convert.ToDouble(renvoliaGiftCardPrice + giftCardPrice);
                                    double extensionCost = extensionRate * (double)seasonalLocation.SeasonalNumberOfMonths;
                                    seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = extensionCost,
                                        Description = String.Format("Renvolia Gift Card Services (${0}/month)", extensionRate.ToString("N2")),
                                        Item = "Gift Card Service:Renvolia",
                                        Quantity = 1
                                    });
                                }
                                else if (giftCardChanged)
                                {
                                    double extensionCost = Convert.ToDouble(giftCardPrice * (double)seasonalLocation.SeasonalNumberOfMonths);

                                    seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                                    {
                                        Cost = extensionCost,
                                        Description = String.Format("Gift Card Services (${0}/month)", giftCardPrice.ToString("N2")),
                                        Item = "Gift Card Service:Gift Card",
                                        Quantity = 1
                                    });
                                }
                            }

                            // Trailer lines: a spacer, the client name, the season dates and the
                            // month count. Both season dates must be set, or .Value throws into
                            // the catch and the invoice is dropped.
                            seasonalInvoice.LineItems.Add(new InvoiceLineItem());
                            seasonalInvoice.LineItems.Add(new InvoiceLineItem() { Description = client.ClientName });
                            seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("{0} - {1}", seasonalLocation.SeasonalEffectiveDate.Value.ToString("MMMM d, yyyy"), seasonalLocation.SeasonalExpirationDate.Value.ToString("MMMM d, yyyy"))
                            });

                            seasonalInvoice.LineItems.Add(new InvoiceLineItem()
                            {
                                Description = String.Format("Total Months Billed: {0}", invoiceMonths)                        
                            });

                            // Here the total is calculated after the trailer lines, which carry no
                            // Cost.
                            if (seasonalInvoice.LineItems.Count > 0)
                            {
                                seasonalInvoice.CalculateTotal();
                                invoices.Add(seasonalInvoice);
                            }
                        }
                        catch(Exception ex)
                        {
                            GlobalUtils.WriteLogEntry(ex);
                        }
                    }
                }
            }

            // Each direct-billed invoice gets a merchant bill amount of half its total, for
            // example 90 gives 45. This loop runs after every invoice has had CalculateTotal.
            foreach (Invoice invoice in invoices)
            {
                if (invoice.GenerateDirectBillingMerchantBill)
                {
                    invoice.DirectBillingMerchantBillAmount = invoice.Total / 2;
                }
            }


            // The list is empty rather than null when nothing was generated. Failures that were
            // logged for individual locations are not reported in the result.
            result.ReturnObject = invoices;
            return result;
        }
    }
}
