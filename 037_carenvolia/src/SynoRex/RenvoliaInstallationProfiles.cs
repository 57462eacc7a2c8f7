/*
 * A plain list of RenvoliaInstallationProfile entries with no added behaviour.
 */
using System.Collections.Generic;

namespace ca.renvolia.SynoRex
{
    public class RenvoliaInstallationProfiles: List<RenvoliaInstallationProfile>
    {

        public RenvoliaInstallationProfiles()
        {

        }
    }
}
