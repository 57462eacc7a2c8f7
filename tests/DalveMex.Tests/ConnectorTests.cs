/*
 * Loads the payment connector the way a payment SDK host would, through MEF exports from
 * DalveMex.dll, and checks its discovery, its merchant-account settings and its card jobs. Account
 * and Sale build the property arrays each call needs, Results and Text pull named values out of
 * the nested response property list, and AssertRefused checks the single error that a refusal
 * carries. Most card jobs run against the shared ServiceFixture, which is expected to refuse them.
 * Two tests put a ServicePeer in its place to script replies, and one points at a port with
 * nothing listening.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using IxtaLin.Tests;
using Microsoft.Dynamics.Retail.PaymentSDK;
using Microsoft.Dynamics.Retail.PaymentSDK.Constants;
using Plugins.Tests;
using Xunit;

namespace DalveMex.Tests
{
    /// <summary>
    /// Every class tagged Collection("service") shares one ServiceFixture, and xUnit runs the tests
    /// of one collection one after another rather than in parallel.
    /// </summary>
    [CollectionDefinition("service")]
    public class ServiceCollection : ICollectionFixture<ServiceFixture> { }

    /// <summary>
    /// The connector as the payment SDK host joins it: its exports found through MEF in DalveMex.dll, called with
    /// merchant-account and transaction properties. The card jobs go through clsIxtaLin to the service of a fresh
    /// installation (IxtaLin's ServiceFixture), which holds no licence and refuses them; the tests check how that
    /// refusal lands in the response.
    /// </summary>
    [Collection("service")]
    public class ConnectorTests
    {
        /// <summary>
        /// Filled by MEF in the constructor and null until ComposeParts runs; each sequence holds
        /// every matching export found in the catalog.
        /// </summary>
        [ImportMany] IEnumerable<IProcessorIdentifier> identifiers = null;
        [ImportMany] IEnumerable<IPaymentProcessor> processors = null;
        [ImportMany] IEnumerable<ITenderProcessor> tenders = null;

        public ConnectorTests()
        {
            // The catalog reads only DalveMex.dll from the test's base directory, so all exports
            // come from that one assembly.
            using (DirectoryCatalog catalog = new DirectoryCatalog(AppDomain.CurrentDomain.BaseDirectory, "DalveMex.dll"))
            using (CompositionContainer container = new CompositionContainer(catalog))
            {
                container.ComposeParts(this);
            }
        }

        /// <summary>
        /// Single throws unless exactly one IPaymentProcessor export was found, which fails any
        /// test that uses it.
        /// </summary>
        IPaymentProcessor Processor { get { return processors.Single(); } }

        /// <summary>
        /// The four merchant-account settings the connector reads. The cashier is always 7 here,
        /// and each caller chooses the host, port and location.
        /// </summary>
        static List<PaymentProperty> Account(string ip, string port, string location)
        {
            return new List<PaymentProperty>
            {
                new PaymentProperty(GenericNamespace.MerchantAccount, "HostIP", ip),
                new PaymentProperty(GenericNamespace.MerchantAccount, "HostPort", port),
                new PaymentProperty(GenericNamespace.MerchantAccount, "HostLoc", location),
                new PaymentProperty(GenericNamespace.MerchantAccount, "Cashier", "7"),
            };
        }

        static Request Sale(decimal amount, params PaymentProperty[] more)
        {
            // Points at the shared service on loopback, with location 1.
            List<PaymentProperty> properties = Account("127.0.0.1", ServiceFixture.Port.ToString(), "1");
            // The amount is a decimal in currency units, e.g. 12.50m, not in cents.
            properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.Amount, amount));
            properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.CurrencyCode, "CAD"));
            properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.TerminalId, "1"));
            // Extra properties, such as a provider transaction id, are appended last.
            properties.AddRange(more);
            return new Request { Locale = "en-US", Properties = properties.ToArray() };
        }

        /// <summary>The results of a card job: the namespace's inner list, by name.</summary>
        static Hashtable Results(Response response, string @namespace)
        {
            // Before any results are read, the first response property must be the job's namespace
            // and the second must carry the connector's name.
            Assert.Equal(@namespace, response.Properties[0].Namespace);
            Assert.Equal("Renvolia Ax Connector", response.Properties[1].StringValue);
            // ConvertToHashtable keys its result by namespace; the entry for this namespace is
            // itself a Hashtable keyed by property name.
            return (Hashtable)PaymentProperty.ConvertToHashtable(response.Properties[0].PropertyList)[@namespace];
        }

        static string Text(Hashtable results, string name)
        {
            // A missing name gives null from the Hashtable, and reading StringValue then throws,
            // which fails the test.
            return ((PaymentProperty)results[name]).StringValue;
        }

        static void AssertRefused(Response response, string message)
        {
            // Assert.Single both requires exactly one error and returns it.
            PaymentError error = Assert.Single(response.Errors);
            Assert.Equal(ErrorCode.SystemUnavailable, error.Code);
            Assert.Equal(message, error.Message);
        }

        [Fact]
        public void HostFindsTheIdentifierTheTenderAndTheProcessor()
        {
            IProcessorIdentifier identifier = identifiers.Single();
            Assert.Equal("Renvolia Ax Connector", identifier.Name);
            // SupportedCountries is compared in order as an object array: CA, then US.
            Assert.Equal(new object[] { "CA", "US" }, identifier.SupportedCountries.ToArray());

            // Any tender id is expected to give a tender whose property bag holds the card number
            // 9999999999999999.
            ITenderInfo tender = tenders.Single().GetTender(Guid.NewGuid());
            Assert.True(tender.HaveTender);
            Assert.Equal("9999999999999999", tender.PropertyBag["CardNumber"]);

            // The processor export must also implement IProcessorIdentifier, with the same name.
            Assert.Equal("Renvolia Ax Connector", ((IProcessorIdentifier)Processor).Name);
        }

        [Fact]
        public void MerchantAccountMetadataGivesTheSettingsWithDefaultsThatValidate()
        {
            Response metadata = Processor.GetMerchantAccountPropertyMetadata(new Request { Locale = "en-US" });
            Assert.Null(metadata.Errors);
            // Ordering by SequenceNumber fixes the order: the assembly name first, then the four
            // settings.
            Assert.Equal(new[] { MerchantAccountProperties.AssemblyName, "HostIP", "HostPort", "HostLoc", "Cashier" },
                metadata.Properties.OrderBy(p => p.SequenceNumber).Select(p => p.Name));
            Assert.All(metadata.Properties, p => Assert.Equal(GenericNamespace.MerchantAccount, p.Namespace));
            Assert.Equal("DalveMex.PmAxConnector", metadata.Properties[0].StringValue);
            Assert.True(metadata.Properties[0].IsReadOnly);
            Assert.Equal(new[] { "127.0.0.1", "32000", "0000", "" }, metadata.Properties.Skip(1).Select(p => p.StringValue));

            // The defaults are passed back unchanged and must validate with no errors.
            Response valid = Processor.ValidateMerchantAccount(new Request { Locale = "en-US", Properties = metadata.Properties });
            Assert.Null(valid.Errors);
        }

        [Fact]
        public void MerchantAccountValidationNamesEachBadSetting()
        {
            // An empty host, a port of 32k and an empty location each give their own error, in
            // that order; the cashier 7 gives none.
            Response response = Processor.ValidateMerchantAccount(new Request { Locale = "en-US", Properties = Account("", "32k", "").ToArray() });
            Assert.All(response.Errors, e => Assert.Equal(ErrorCode.ConnectorMerchantAccountSaveFailed, e.Code));
            Assert.Equal(new[] { "Invalid Renvolia host ip value", "Invalid Renvolia port value", "Invalid Renvolia location value" },
                response.Errors.Select(e => e.Message));
        }

        [Fact]
        public void AuthorizeCarriesTheServicesRefusal()
        {
            // 12.50 goes to the shared service, which answers with code 2. The connector is
            // expected to report that as NotAuthorized with the service's message and no approval
            // code, plus one SystemUnavailable error.
            Response response = Processor.Authorize(Sale(12.50m), null);
            Hashtable results = Results(response, GenericNamespace.AuthorizationResponse);
            Assert.Equal("NotAuthorized", Text(results, AuthorizationResponseProperties.AuthorizationResult));
            Assert.Equal("2", Text(results, AuthorizationResponseProperties.ResponseCode));
            Assert.Equal("Request not supported", Text(results, AuthorizationResponseProperties.ProviderMessage));
            Assert.Equal("Authorization", Text(results, AuthorizationResponseProperties.TransactionType));
            Assert.False(results.ContainsKey(AuthorizationResponseProperties.ApprovalCode));
            AssertRefused(response, "Request not supported");
        }

        [Fact]
        public void RefundCarriesTheServicesRefusal()
        {
            // The same refusal for a refund: NotRefunded with code 2.
            Response response = Processor.Refund(Sale(5.25m), null);
            Hashtable results = Results(response, GenericNamespace.RefundResponse);
            Assert.Equal("NotRefunded", Text(results, RefundResponseProperties.RefundResult));
            Assert.Equal("2", Text(results, RefundResponseProperties.ResponseCode));
            Assert.Equal("Request not supported", Text(results, RefundResponseProperties.ProviderMessage));
            Assert.Equal("Refund", Text(results, RefundResponseProperties.TransactionType));
            AssertRefused(response, "Request not supported");
        }

        [Fact]
        public void VoidCarriesTheServicesRefusal()
        {
            // Void needs the original provider transaction id, given here as 1; this overload
            // takes only the request.
            Response response = Processor.Void(Sale(12.50m,
                new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.AuthorizationProviderTransactionId, "1")));
            Hashtable results = Results(response, GenericNamespace.VoidResponse);
            Assert.Equal("NotVoided", Text(results, VoidResponseProperties.VoidResult));
            Assert.Equal("2", Text(results, VoidResponseProperties.ResponseCode));
            Assert.Equal("Request not supported", Text(results, VoidResponseProperties.ProviderMessage));
            Assert.Equal("Void", Text(results, VoidResponseProperties.TransactionType));
            AssertRefused(response, "Request not supported");
        }

        [Fact]
        public void AuthorizeWithoutTheServiceSaysItIsNotRunning()
        {
            // Binding port 0 lets the OS choose a free loopback port, and stopping the listener at
            // once leaves nothing listening on it when Authorize connects.
            System.Net.Sockets.TcpListener probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            int closedPort = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            List<PaymentProperty> properties = Account("127.0.0.1", closedPort.ToString(), "1");
            properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.Amount, 12.50m));
            Response response = Processor.Authorize(new Request { Locale = "en-US", Properties = properties.ToArray() }, null);
            Hashtable results = Results(response, GenericNamespace.AuthorizationResponse);
            Assert.Equal("NotAuthorized", Text(results, AuthorizationResponseProperties.AuthorizationResult));
            // With no reply there is no response code, so it is expected to be empty, and the
            // single error carries the not-running message.
            Assert.Equal("", Text(results, AuthorizationResponseProperties.ResponseCode));
            AssertRefused(response, "Renvolia service is not running or no Credit/Debit provider enabled");
        }

        [Fact]
        public void RequestsLackingWhatTheJobNeedsAreRefusedAsInvalid()
        {
            Request noAmount = Sale(1m);
            // Each case removes one property the job needs: the amount for authorize, HostLoc for
            // refund, and, for void, the provider transaction id, which Sale never adds.
            noAmount.Properties = noAmount.Properties.Where(p => p.Name != TransactionDataProperties.Amount).ToArray();
            Assert.Equal("Invalid Amount", Assert.Single(Processor.Authorize(noAmount, null).Errors).Message);

            Request noLocation = Sale(1m);
            noLocation.Properties = noLocation.Properties.Where(p => p.Name != "HostLoc").ToArray();
            Assert.Equal("Invalid Renvolia Settings", Assert.Single(Processor.Refund(noLocation, null).Errors).Message);

            Response noTransaction = Processor.Void(Sale(1m));
            Assert.Equal(ErrorCode.InvalidRequest, Assert.Single(noTransaction.Errors).Code);
            Assert.Equal("Invalid Renvolia Transaction ID", noTransaction.Errors[0].Message);
            // An invalid void is expected to return errors only, with Properties left null.
            Assert.Null(noTransaction.Properties);
        }

        [Fact]
        public void ApprovalsWithoutAProcessedAmountReportTheRequestedAmount()
        {
            // A peer in the service's place (behind its licence check): provider list and timeout first, then every
            // card job approved with a reply that carries no ProcessedAmount.
            using (var service = new ServicePeer(r => r.Get("REQUEST_TYPE") != "99"
                ? ServicePeer.Tags("TransRespCode", "0", "TransRespMsg", "APPROVED", "PAYLinqTransId", "77", "ProviderTransID", "AUTH77", "CardTypeUsed", "VI", "ProcessedAmount", "")
                : ServicePeer.Tags("TransRespCode", "0", "TransRespMsg", r.Get("ACTION_TYPE") == "00" ? "PAYL|1" : "30000")))
            {
                // The peer approves every card job with an empty ProcessedAmount. The request
                // carries only the account settings and the amount, with no currency or terminal
                // id.
                List<PaymentProperty> properties = Account("127.0.0.1", service.Port.ToString(), "1");
                properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.Amount, 12.50m));
                Request request = new Request { Locale = "en-US", Properties = properties.ToArray() };
                decimal approved;

                Response sale = Processor.Authorize(request, null);
                Assert.Null(sale.Errors);
                Assert.Equal("Approved", Text(Results(sale, GenericNamespace.AuthorizationResponse), AuthorizationResponseProperties.AuthorizationResult));
                // GetPropertyValue pulls ApprovedAmount out of the nested list. With
                // ProcessedAmount empty, the approved amount is expected to equal the 12.50
                // requested.
                Assert.True(PaymentProperty.GetPropertyValue(PaymentProperty.ConvertToHashtable(sale.Properties[0].PropertyList), GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ApprovedAmount, out approved));
                Assert.Equal(12.50m, approved);

                // The same request is reused for a refund, which must also report 12.50.
                Response refund = Processor.Refund(request, null);
                Assert.Null(refund.Errors);
                Assert.Equal("Approved", Text(Results(refund, GenericNamespace.RefundResponse), RefundResponseProperties.RefundResult));
                Assert.True(PaymentProperty.GetPropertyValue(PaymentProperty.ConvertToHashtable(refund.Properties[0].PropertyList), GenericNamespace.RefundResponse, RefundResponseProperties.ApprovedAmount, out approved));
                Assert.Equal(12.50m, approved);
            }
        }

        [Fact]
        public void SalesFiftyNineSecondsApartCarryDifferentTransactionNumbers()
        {
            // e.g. 10:20:42 and 10:21:41: different times of one day with the same hour + minute + second.
            using (var service = new ServicePeer(r => r.Get("REQUEST_TYPE") != "99" ? ServicePeer.NotLicensed(r)
                : ServicePeer.Tags("TransRespCode", "0", "TransRespMsg", r.Get("ACTION_TYPE") == "00" ? "PAYL|1" : "30000")))
            {
                // The peer answers type 99 requests with fixed values and every other request with
                // its not-licensed reply; the test only reads which transaction numbers arrive.
                List<PaymentProperty> properties = Account("127.0.0.1", service.Port.ToString(), "1");
                properties.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.Amount, 12.50m));
                Request sale = new Request { Locale = "en-US", Properties = properties.ToArray() };
                // Waits for a start time whose second is not 0, whose minute is not 59, and which
                // falls in the first half of its second. Fifty-nine seconds later the minute has
                // then risen by one and the second fallen by one within the same hour, keeping the
                // sum. A start at second 0 would stay in the same minute, and one at minute 59
                // would roll the hour.
                while (DateTime.Now.Second == 0 || DateTime.Now.Minute == 59 || DateTime.Now.Millisecond > 500)
                    System.Threading.Thread.Sleep(20);
                DateTime first = DateTime.Now;
                Processor.Authorize(sale, null);
                // Sleeps the rest of the 59 seconds measured from first, so the time spent in the
                // first Authorize is not added on.
                System.Threading.Thread.Sleep(first.AddSeconds(59) - DateTime.Now);
                Processor.Authorize(sale, null);

                // REQUEST_TYPE 00 picks out the two sale requests from the configuration ones, and
                // their REQ_TRANS_ID values must differ.
                string[] numbers = service.Requests.Where(r => r.Get("REQUEST_TYPE") == "00").Select(r => r.Get("REQ_TRANS_ID")).ToArray();
                Assert.Equal(2, numbers.Length);
                Assert.NotEqual(numbers[0], numbers[1]);
            }
        }
    }
}
