/*
 * Loads the connector assembly through MEF and prints its identifier and tender. It then builds
 * merchant-account properties from the metadata, with command-line overrides, and validates them.
 * An authorization, a refund and a void follow, all with the same sale properties; the void also
 * carries the provider transaction id read back from the authorization. Each response is printed
 * as flattened name-value pairs, followed by its errors.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using Microsoft.Dynamics.Retail.PaymentSDK;
using Microsoft.Dynamics.Retail.PaymentSDK.Constants;

namespace DalveMexExample
{
    /// <summary>
    /// A payment SDK host in a few lines: composes the connectors of DalveMex.dll through MEF, shows the identifier and
    /// the merchant-account settings, validates them, then authorizes, refunds and voids through the service.
    /// Usage: DalveMexExample [host=127.0.0.1] [port=32000] [location=0000] [amount=12.50] [terminal=1]
    /// </summary>
    class Program
    {
        /// <summary>
        /// ComposeParts fills these with every matching export from the catalog; Run uses the first
        /// of each.
        /// </summary>
        [ImportMany] IEnumerable<IProcessorIdentifier> identifiers = null;
        [ImportMany] IEnumerable<IPaymentProcessor> processors = null;
        [ImportMany] IEnumerable<ITenderProcessor> tenders = null;

        static void Main(string[] args)
        {
            Program host = new Program();
            // Only DalveMex.dll in the program's own directory is searched.
            using (DirectoryCatalog catalog = new DirectoryCatalog(AppDomain.CurrentDomain.BaseDirectory, "DalveMex.dll"))
            using (CompositionContainer container = new CompositionContainer(catalog))
            {
                // Composition must come before Run, which reads the imported collections.
                container.ComposeParts(host);
                host.Run(args);
            }
        }

        void Run(string[] args)
        {
            // First throws if the assembly exports no identifier.
            IProcessorIdentifier identifier = identifiers.First();
            Console.WriteLine("Connector {0}, countries {1}", identifier.Name, string.Join(",", identifier.SupportedCountries.ToArray()));
            // Each run passes a new Guid, and the tender's CardNumber property is printed as the
            // bag holds it.
            ITenderInfo tender = tenders.First().GetTender(Guid.NewGuid());
            Console.WriteLine("Tender: {0}, card {1}", tender.HaveTender, tender.PropertyBag["CardNumber"]);

            IPaymentProcessor processor = processors.First();
            Response metadata = processor.GetMerchantAccountPropertyMetadata(new Request { Locale = "en-US" });
            // Indexed by each setting's SequenceNumber: settings 1 to 3 take host, port and
            // location from the arguments, while 0 and 4 keep their metadata values. This relies
            // on sequence numbers from 0 to 4.
            string[] given = { null, args.ElementAtOrDefault(0), args.ElementAtOrDefault(1), args.ElementAtOrDefault(2), null };
            List<PaymentProperty> account = new List<PaymentProperty>();
            foreach (PaymentProperty setting in metadata.Properties.OrderBy(p => p.SequenceNumber))
            {
                string value = given[setting.SequenceNumber] ?? setting.StringValue;
                Console.WriteLine("  {0} {1} = {2}", setting.DisplayName, setting.Name, value);
                account.Add(new PaymentProperty(setting.Namespace, setting.Name, value));
            }
            Print("Validate", processor.ValidateMerchantAccount(new Request { Locale = "en-US", Properties = account.ToArray() }));

            // The invariant culture makes 12.50 parse the same under any system locale.
            decimal amount = decimal.Parse(args.ElementAtOrDefault(3) ?? "12.50", System.Globalization.CultureInfo.InvariantCulture);
            // Copies the account properties and adds the amount in CAD and the terminal id, which
            // defaults to 1.
            List<PaymentProperty> sale = new List<PaymentProperty>(account)
            {
                new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.Amount, amount),
                new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.CurrencyCode, "CAD"),
                new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.TerminalId, args.ElementAtOrDefault(4) ?? "1"),
            };
            Response authorization = processor.Authorize(new Request { Locale = "en-US", Properties = sale.ToArray() }, null);
            Print("Authorize", authorization);
            // The refund reuses the sale properties exactly.
            Print("Refund", processor.Refund(new Request { Locale = "en-US", Properties = sale.ToArray() }, null));

            // The void names the authorization by its provider transaction id; a refused one has none, so it is voided as 0.
            string transactionId;
            // Reads the id from the nested list of the first response property.
            PaymentProperty.GetPropertyValue(PaymentProperty.ConvertToHashtable(authorization.Properties?[0].PropertyList),
                GenericNamespace.AuthorizationResponse, AuthorizationResponseProperties.ProviderTransactionId, out transactionId);
            sale.Add(new PaymentProperty(GenericNamespace.TransactionData, TransactionDataProperties.AuthorizationProviderTransactionId, transactionId ?? "0"));
            Print("Void", processor.Void(new Request { Locale = "en-US", Properties = sale.ToArray() }));
        }

        static void Print(string job, Response response)
        {
            Console.WriteLine("{0}:", job);
            // Flattens one level: each property's nested list is printed, or the property itself
            // when it has none; a null value prints as a dash.
            foreach (PaymentProperty property in response.Properties ?? new PaymentProperty[0])
                foreach (PaymentProperty result in property.PropertyList ?? new[] { property })
                    Console.WriteLine("  {0}.{1} = {2}", result.Namespace, result.Name, result.StringValue ?? "-");
            // Errors follow the properties; a null list prints nothing.
            foreach (PaymentError error in response.Errors ?? new PaymentError[0])
                Console.WriteLine("  error {0}: {1}", error.Code, error.Message);
        }
    }
}
