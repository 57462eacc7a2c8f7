/*
 * Checks RenvoliaClient's licence validation and renewal, FinanceGlobal.GenerateInvoicing, and the
 * XmlData round trips of client, location, invoice line and list records, all in memory.
 * GenerateInvoicing takes the invoicing type, the client, the client as it was before (for
 * updates), the dealer and a user name. It returns a result whose ReturnObject is a list of
 * Invoice. The Location helper hands out active locations marked unchanged, and the tests then set
 * terminal counts and modules to describe what changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ca.renvolia.SynoRex;
using ca.renvolia.SynoRex.Finance;
using Xunit;

namespace SynoRex.Tests
{
    /// <summary>
    /// The client licence, renewal and invoicing rules behind the central web service's client and
    /// invoice records (IPayLinq GetClientByClientId, CreateInvoice, GetInvoices).
    /// </summary>
    public class LicenceAndInvoicingTests
    {
        /// <summary>
        /// HasChanges is reset after the initializer so each location starts unchanged, whatever
        /// its property setters record.
        /// </summary>
        private static RenvoliaClientLocation Location(string id, int terminals, bool isNew = false)
        {
            var location = new RenvoliaClientLocation(isNew) { LocationId = id, TerminalLicenses = terminals, IsActive = true };
            location.HasChanges = false;
            return location;
        }

        [Fact]
        public void LicenceDetails_DirectBillingNeedsPriceAndAccount_ExpiryOnlyWarns()
        {
            // Expired 40 days ago, with direct billing but no debit/credit price and no GL
            // account: those two unset values are the two errors, and the past expiry is a
            // warning.
            var client = new RenvoliaClient { ClientType = RenvoliaClient.ClientTypes.Client, DirectBilling = true, LicenseExpirationDate = DateTime.Now.AddDays(-40) };

            var result = client.ValidateLicenseDetails();
            Assert.False(result.IsValid);
            Assert.Equal(2, result.Errors.Count);
            Assert.True(result.HasWarnings);

            // Supplying both values makes the result valid while the warning stays, so the expiry
            // alone does not make it invalid here.
            client.DebitCreditLicensePrice = 7.5m;
            client.QuickBooksGLAccount = "4000";
            result = client.ValidateLicenseDetails();
            Assert.True(result.IsValid);
            Assert.True(result.HasWarnings);

            // An expiry two months ahead clears the warning.
            client.LicenseExpirationDate = DateTime.Now.AddMonths(2);
            Assert.False(client.ValidateLicenseDetails().HasWarnings);
        }

        [Fact]
        public void Renewal_MovesExpiryOneBillingCycleToTheEndOfTheMonth()
        {
            var client = new RenvoliaClient { BillingCycle = FinanceGlobal.BillingCycles.Quarterly, LicenseExpirationDate = new DateTime(2025, 3, 15) };
            // Quarterly moves an expiry on the 15th of the third month three months on and then to
            // 23:59:59 on the last day of that sixth month.
            Assert.Equal(new DateTime(2025, 6, 30, 23, 59, 59), client.RenewLicenseExpirationDate());

            client.BillingCycle = FinanceGlobal.BillingCycles.Annual;
            // The annual result lands a year after the quarterly one, not after the starting
            // expiry, so the first renewal also stored its result in LicenseExpirationDate.
            Assert.Equal(new DateTime(2026, 6, 30, 23, 59, 59), client.RenewLicenseExpirationDate());
        }

        [Fact]
        public void NewLicenceInvoice_BillsTheWholePeriod_ClientPriceBeatsDealerPrice()
        {
            // The client has a gift card price but no debit/credit price; the dealer has both.
            var client = new RenvoliaClient
            {
                ClientName = "Cafe", DealerClientId = "D000000001", LicensePeriod = 12,
                BillingCycle = FinanceGlobal.BillingCycles.Annual, LicenseExpirationDate = DateTime.Now.AddMonths(12),
                GiftCardLicensePrice = 4m
            };
            var location = Location("L1", 2);
            location.GiftCardModuleEnabled = true;
            client.Locations = new List<RenvoliaClientLocation> { location, Location("L2", 0) };
            var dealer = new RenvoliaClient { ClientName = "Dealer", DebitCreditLicensePrice = 6m, GiftCardLicensePrice = 9m };

            // With no original client this is a new licence, billed through the dealer given.
            var result = FinanceGlobal.GenerateInvoicing(FinanceGlobal.InvoicingType.New, client, null, dealer, "tester",
                locationTypes: FinanceGlobal.InvoiceLocationTypes.STANDARD);

            var invoice = Assert.Single((List<Invoice>)result.ReturnObject);
            Assert.Equal(Invoice.InvoicePurposes.NewLicense, invoice.InvoicePurpose);
            // DealerClientId makes the dealer the bill-to party, with the dealer's name as
            // company.
            Assert.Equal("D000000001", invoice.BillToClientId);
            Assert.Equal("Dealer", invoice.BillToCompanyName);
            // There is no client debit/credit price, so the dealer's 6 applies: 6 × 12 months × 2
            // terminals on L1 = 144.
            Assert.Equal(6 * 12 * 2, invoice.LineItems.Single(x => x.Item == "Debit/Credit").Total);
            // The client's gift card price of 4 wins over the dealer's 9, billed by month for the
            // one enabled location and not by terminal: 4 × 12 = 48, making 192 in all.
            Assert.Equal(4 * 12, invoice.LineItems.Single(x => x.Item == "Gift Card Service:Gift Card").Total);
            Assert.Equal(6 * 12 * 2 + 4 * 12, invoice.Total);
            // L2 has no terminals and gets no line of its own.
            Assert.DoesNotContain(invoice.LineItems, x => x.Description.StartsWith("Location L2"));
        }

        [Fact]
        public void UpdateInvoice_BillsOnlyAddedTerminalsForTheMonthsLeft()
        {
            var firstOfMonth = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
            var original = new RenvoliaClient { ClientId = "R000000042" };
            // The original has L1 with 2 terminals and L2 with 3; the updated client has 3 and 1.
            original.Locations = new List<RenvoliaClientLocation> { Location("L1", 2), Location("L2", 3) };

            // DirectBilling with no dealer makes the client itself the bill-to party; with no
            // client price, FinanceGlobal.__DEFAULTPRICE_CRDB applies.
            var client = new RenvoliaClient { ClientId = "R000000042", ClientName = "Cafe", DirectBilling = true, LicenseExpirationDate = firstOfMonth.AddMonths(4) };
            var grown = Location("L1", 2);
            grown.TerminalLicenses = 3;
            var shrunk = Location("L2", 3);
            shrunk.TerminalLicenses = 1;
            client.Locations = new List<RenvoliaClientLocation> { grown, shrunk };

            var result = FinanceGlobal.GenerateInvoicing(FinanceGlobal.InvoicingType.Update, client, original, null, "tester",
                locationTypes: FinanceGlobal.InvoiceLocationTypes.STANDARD);

            var invoice = Assert.Single((List<Invoice>)result.ReturnObject);
            Assert.Equal(Invoice.InvoicePurposes.LicenseChange, invoice.InvoicePurpose);
            Assert.Equal("R000000042", invoice.BillToClientId);
            // One Debit/Credit line covers the single terminal added on L1; the two removed from
            // L2 give no credit, as the invoice total equals this charge.
            var charge = Assert.Single(invoice.LineItems, x => x.Item == "Debit/Credit");
            Assert.Equal(1, charge.Quantity);
            // An expiry four months after the first of the current month works out here to three
            // billed months at the default price.
            Assert.Equal(FinanceGlobal.__DEFAULTPRICE_CRDB * 3, charge.Total);
            Assert.Equal(FinanceGlobal.__DEFAULTPRICE_CRDB * 3, invoice.Total);
        }

        [Fact]
        public void ClientLocationAndInvoiceRecords_KeepTheirNotesAndFlagsThroughTheirXml()
        {
            var client = new RenvoliaClient { ClientName = "Cafe", DeactivationNotes = "Closed: rent & taxes <unpaid>" };
            // The notes hold &, < and >, which the XmlData must escape and restore.
            Assert.Equal("Closed: rent & taxes <unpaid>", new RenvoliaClient { XmlData = client.XmlData }.DeactivationNotes);

            var location = Location("L1", 2);
            location.DeactivationNotes = "Moved to L2";
            var locationCopy = new RenvoliaClientLocation(false) { XmlData = location.XmlData };
            Assert.Equal("Moved to L2", locationCopy.DeactivationNotes);

            var line = new InvoiceLineItem { Item = "Debit/Credit", Cost = 6, Quantity = 2, Taxable = true };
            // The line built from its own XmlData keeps Taxable.
            Assert.True(new InvoiceLineItem(line.XmlData).Taxable);
        }

        [Fact]
        public void ClientLists_KeepEachUnsavedItem_AndReloadWithoutDuplicates()
        {
            // Two new, unsaved items are both kept, in the order added.
            var gateways = new PaymentGateways { new PaymentGateway { CompanyName = "Gateway A" }, new PaymentGateway { CompanyName = "Gateway B" } };
            Assert.Equal(new[] { "Gateway A", "Gateway B" }, gateways.Select(x => x.CompanyName));
            var processors = new PaymentProcessors { new PaymentProcessor { CompanyName = "Proc A" }, new PaymentProcessor { CompanyName = "Proc B" } };
            Assert.Equal(new[] { "Proc A", "Proc B" }, processors.Select(x => x.CompanyName));
            var types = new PaymentTerminalTypes { new PaymentTerminalType { Manufacturer = "Ingenico", TerminalName = "iCT250" }, new PaymentTerminalType { Manufacturer = "Verifone", TerminalName = "MX915" } };
            // DisplayName joins manufacturer and terminal name with a space.
            Assert.Equal(new[] { "Ingenico iCT250", "Verifone MX915" }, types.Select(x => x.DisplayName));

            // Fresh Guids keep the two products distinct.
            var products = new DealerPOSProducts { new DealerPOSProduct { POSProductId = Guid.NewGuid(), Notes = "Dine-in" }, new DealerPOSProduct { POSProductId = Guid.NewGuid() } };
            string saved = products.XmlData;
            products[0].Notes = "Edited, not saved";
            // Assigning the saved XmlData replaces the list's contents: the count stays 2 instead
            // of growing, and the unsaved edit is gone.
            products.XmlData = saved;
            Assert.Equal(2, products.Count);
            Assert.Equal("Dine-in", products[0].Notes);
        }
    }
}
