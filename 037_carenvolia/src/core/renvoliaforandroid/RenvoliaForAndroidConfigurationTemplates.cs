/*
 * Serializable wrapper that keeps configuration templates in a bindable list, created empty so
 * Templates is not null after construction.
 */
using System;
using System.ComponentModel;

namespace ca.renvolia.core.renvoliaforandroid
{
	[Serializable]
	public class RenvoliaForAndroidConfigurationTemplates
	{
		public RenvoliaForAndroidConfigurationTemplates()
		{
			
		}

		public BindingList<RenvoliaForAndroidConfigurationTemplate> Templates { get; set; } = new BindingList<RenvoliaForAndroidConfigurationTemplate>();
	}
}
