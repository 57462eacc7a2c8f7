namespace ca.renvolia.UI.RuntimeConfigurationConsole.Properties
{
    /// <summary>The console's own texts (Resources.resx).</summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new global::System.Resources.ResourceManager("ca.renvolia.UI.RuntimeConfigurationConsole.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        /// <summary>The command-line help that /? shows.</summary>
        internal static string CONSOLEHELP
        {
            get { return ResourceManager.GetString("CONSOLEHELP", Culture); }
        }
    }
}
