using System;

namespace ca.renvolia.core.renvoliaforandroid
{
    /// <summary>
    /// Defines the base/core/underlying/minimum requirements of any
    /// application configurarion
    /// </summary>
    [Serializable]
    public class BaseApplicationSettings
    {

        /// <summary>
        /// Only TablePay is listed; this enum is separate from TerminalSettings.APPLICATIONS, which
        /// also has NONE and numbers its members from zero.
        /// </summary>
        public enum APPLICATIONS
        {
            TablePay
        }

        public BaseApplicationSettings()
        {
           
        }

    }
}
