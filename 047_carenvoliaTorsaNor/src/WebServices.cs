/*
 * Neither method touches state: the first returns with no effect, and the second returns true on
 * every call.
 */
namespace ca.renvolia.TorsaNor
{
    public class WebServices
    {
        public void PostTerminalChangesToWebServices()
        {
        }

        public bool ValidateConfigurationAndClientLicense()
        {
            return true;
        }
    }
}
