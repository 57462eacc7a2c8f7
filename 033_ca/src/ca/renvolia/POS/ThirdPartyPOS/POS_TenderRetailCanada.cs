/*
 * Routes each IPOS request to this class's SendRequestToPOS override; as written, the parse,
 * conversion and send overrides all return null, so ProcessRequest returns null for every request.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
    class POS_TenderRetailCanada : AbstractPOS, IPOS
    {

        public POSResponse ProcessRequest(POSRequest request)
        {
            return SendRequestToPOS(request);
        }

        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            return null;
        }

        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            return null;
        }

        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            return null;
        }
    }
}
