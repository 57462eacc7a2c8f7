/*
 * Holds the full set of configuration templates as one serializable list, each template identified
 * by its own Guid.
 */
using System;
using System.ComponentModel;

namespace ca.renvolia.SynoRex.RenvoliaForWindows
{
    [System.SerializableAttribute()]
    public class RenvoliaForWindowsConfigurationTemplates
    {
        public BindingList<RenvoliaForWindowsConfigurationTemplate> Templates { get; set; } = new BindingList<RenvoliaForWindowsConfigurationTemplate>();
    }
}
