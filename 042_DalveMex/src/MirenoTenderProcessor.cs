/*
 * Exports a tender processor that answers every GetTender call with a new TenderInfo reporting a
 * tender present, whatever host session is passed.
 */
namespace DalveMex
{
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel.Composition;

    using Microsoft.Dynamics.Retail.Diagnostics;
    using Microsoft.Dynamics.Retail.PaymentSDK;

    [Export(typeof(ITenderProcessor))]
    public class MirenoTenderProcessor : PmAxConnectorIdentifier, ITenderProcessor
    {
        public ITenderInfo GetTender(object hostSessionId)
        {
            return new TenderInfo();
        }

        internal sealed class TenderInfo : ITenderInfo
        {
            public bool HaveTender
            {
                get;
                set;
            }

            public IDictionary<string, object> PropertyBag
            {
                get;
                set;
            }

            public TenderInfo()
            {
                // The bag must exist before Add; CardNumber is added once per instance, since a
                // second Add of the same key would throw.
                this.PropertyBag = new Dictionary<string, object>();
                this.PropertyBag.Add("CardNumber", "9999999999999999");
                this.HaveTender = true;
            }
        }
    }
}
