using System;

namespace ca.renvolia.core.renvoliaforandroid
{
	/// <summary>
	/// Provides a generic container for RenvoliaFramework Android application configurations
	/// </summary>
	[Serializable]
	public class RenvoliaForAndroidConfigurationTemplate
	{
		// MY GUID TO HELP SORT BY MOST RECENTLY ADDED/UPDATED
		public Guid Guid { get; set; } = System.Guid.NewGuid();
		public String ClientId { get; set; }
		public String Name { get; set; }
		public TerminalSettings TerminalSettings { get; set; }

		/// <summary>
		/// Used to create a copy of this class.
		/// Set <code>asClone</code> to true to duplicate the original including
		/// the <code>Guid</code>.
		/// <p><b>Default: false</b></p>
		/// </summary>
		/// <param name="asClone"></param>
		/// <returns></returns>
		public RenvoliaForAndroidConfigurationTemplate Copy(Boolean asClone = false)
		{
			// Copies by a JSON round trip, so only members that Newtonsoft.Json serializes reach
			// the copy, and nested objects such as TerminalSettings become new instances rather
			// than shared references.
			RenvoliaForAndroidConfigurationTemplate temp = Newtonsoft.Json.JsonConvert.DeserializeObject<RenvoliaForAndroidConfigurationTemplate>(Newtonsoft.Json.JsonConvert.SerializeObject(this));
			if (!asClone)
			{
				// A new Guid keeps the copy apart from the original wherever templates are matched
				// or sorted by Guid.
				temp.Guid = System.Guid.NewGuid();
				// A null Name becomes " (COPY)" because concatenation treats null as empty.
				temp.Name = temp.Name + " (COPY)";
			}

			return temp;
		}

	}
}
