/*
 * Holds the integration type values used in configuration responses.
 */
namespace ca.renvolia.taxipay
{
    public class GlobalConstants
    {
        public enum INTEGRATIONTYPES
        {
            STANDALONE = 0
            , BACKOFFICE = 1
            , DISPATCH = 2
        }

        public GlobalConstants() { }
    }
}
