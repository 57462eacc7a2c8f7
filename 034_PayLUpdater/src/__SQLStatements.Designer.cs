namespace PayLUpdater {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class __SQLStatements {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal __SQLStatements() {
        }
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("PayLUpdater.__SQLStatements", typeof(__SQLStatements).Assembly);
                }
                return resourceMan;
            }
        }
        
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string CONFIGURATION_GETINSTALLATIONCONFIGURATION {
            get {
                return ResourceManager.GetString("CONFIGURATION_GETINSTALLATIONCONFIGURATION", resourceCulture);
            }
        }
        
        internal static string CONFIGURATION_SETINSTALLATIONSTATE {
            get {
                return ResourceManager.GetString("CONFIGURATION_SETINSTALLATIONSTATE", resourceCulture);
            }
        }
        
        internal static string TERMINALS_GETWITHLASTTRANSDATE {
            get {
                return ResourceManager.GetString("TERMINALS_GETWITHLASTTRANSDATE", resourceCulture);
            }
        }
    }
}
