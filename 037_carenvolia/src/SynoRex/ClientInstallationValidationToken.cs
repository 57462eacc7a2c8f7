using System;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// What an installation sends to the web service to have its licence and configuration
    /// validated (IPayLinq.ValidateClientLicenseAndConfiguration); built by the runtime
    /// configuration.
    /// </summary>
    [Serializable]
    public class ClientInstallationValidationToken
    {
        public GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS ConfigurationLevel { get; set; }
        public int InstallationId { get; set; }
        public DateTime? LastConnectDate { get; set; }

        /// <summary>
        /// The licensed client; created here so that callers fill it in place.
        /// </summary>
        public RenvoliaClient License { get; set; } = new RenvoliaClient();
    }

    /// <summary>
    /// The web service's answer to a ClientInstallationValidationToken.
    /// </summary>
    [Serializable]
    public class ClientInstallationValidationResponseToken
    {
    }
}
