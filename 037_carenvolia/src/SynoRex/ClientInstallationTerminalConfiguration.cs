using System;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// An installation's terminal configuration as posted to the web service
    /// (IPayLinq.PostClientInstallationTerminalConfiguration).
    /// </summary>
    [Serializable]
    public class ClientInstallationTerminalConfiguration
    {
    }

    /// <summary>
    /// The web service's answer to a posted terminal configuration.
    /// </summary>
    [Serializable]
    public class ClientInstallationTerminalConfigurationOverride
    {
    }
}
