/*
 * Pairs a flag with the Guid of the template to apply to new installations.
 */
using System;

namespace ca.renvolia.SynoRex.RenvoliaForWindows
{
    public class RenvoliaForWindowsDefaultTemplateSettings
    {
        public bool ApplyTemplateToNewInstallations { get; set; }
        public Guid TemplateGuid { get; set; }
    }
}
