namespace ca.renvolia.paymentprocessors.Clover.Properties {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class __PROCESSORMESSAGES_RENVOLIA {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal __PROCESSORMESSAGES_RENVOLIA() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if ((resourceMan == null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ca.renvolia.paymentprocessors.Clover.Properties.__PROCESSORMESSAGES-RENVOLIA", typeof(__PROCESSORMESSAGES_RENVOLIA).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string SPSI_RC_050 {
            get {
                return ResourceManager.GetString("SPSI_RC_050", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_051 {
            get {
                return ResourceManager.GetString("SPSI_RC_051", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_052 {
            get {
                return ResourceManager.GetString("SPSI_RC_052", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_053 {
            get {
                return ResourceManager.GetString("SPSI_RC_053", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_054 {
            get {
                return ResourceManager.GetString("SPSI_RC_054", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_055 {
            get {
                return ResourceManager.GetString("SPSI_RC_055", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_056 {
            get {
                return ResourceManager.GetString("SPSI_RC_056", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_057 {
            get {
                return ResourceManager.GetString("SPSI_RC_057", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_058 {
            get {
                return ResourceManager.GetString("SPSI_RC_058", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_059 {
            get {
                return ResourceManager.GetString("SPSI_RC_059", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_060 {
            get {
                return ResourceManager.GetString("SPSI_RC_060", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_061 {
            get {
                return ResourceManager.GetString("SPSI_RC_061", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_062 {
            get {
                return ResourceManager.GetString("SPSI_RC_062", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_063 {
            get {
                return ResourceManager.GetString("SPSI_RC_063", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_064 {
            get {
                return ResourceManager.GetString("SPSI_RC_064", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_065 {
            get {
                return ResourceManager.GetString("SPSI_RC_065", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_066 {
            get {
                return ResourceManager.GetString("SPSI_RC_066", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_067 {
            get {
                return ResourceManager.GetString("SPSI_RC_067", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_068 {
            get {
                return ResourceManager.GetString("SPSI_RC_068", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_069 {
            get {
                return ResourceManager.GetString("SPSI_RC_069", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_070 {
            get {
                return ResourceManager.GetString("SPSI_RC_070", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_071 {
            get {
                return ResourceManager.GetString("SPSI_RC_071", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_072 {
            get {
                return ResourceManager.GetString("SPSI_RC_072", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_073 {
            get {
                return ResourceManager.GetString("SPSI_RC_073", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_074 {
            get {
                return ResourceManager.GetString("SPSI_RC_074", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_075 {
            get {
                return ResourceManager.GetString("SPSI_RC_075", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_076 {
            get {
                return ResourceManager.GetString("SPSI_RC_076", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_077 {
            get {
                return ResourceManager.GetString("SPSI_RC_077", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_078 {
            get {
                return ResourceManager.GetString("SPSI_RC_078", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_079 {
            get {
                return ResourceManager.GetString("SPSI_RC_079", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_080 {
            get {
                return ResourceManager.GetString("SPSI_RC_080", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_081 {
            get {
                return ResourceManager.GetString("SPSI_RC_081", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_082 {
            get {
                return ResourceManager.GetString("SPSI_RC_082", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_083 {
            get {
                return ResourceManager.GetString("SPSI_RC_083", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_084 {
            get {
                return ResourceManager.GetString("SPSI_RC_084", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_085 {
            get {
                return ResourceManager.GetString("SPSI_RC_085", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_086 {
            get {
                return ResourceManager.GetString("SPSI_RC_086", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_087 {
            get {
                return ResourceManager.GetString("SPSI_RC_087", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_088 {
            get {
                return ResourceManager.GetString("SPSI_RC_088", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_089 {
            get {
                return ResourceManager.GetString("SPSI_RC_089", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_090 {
            get {
                return ResourceManager.GetString("SPSI_RC_090", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_091 {
            get {
                return ResourceManager.GetString("SPSI_RC_091", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_092 {
            get {
                return ResourceManager.GetString("SPSI_RC_092", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_093 {
            get {
                return ResourceManager.GetString("SPSI_RC_093", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_094 {
            get {
                return ResourceManager.GetString("SPSI_RC_094", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_095 {
            get {
                return ResourceManager.GetString("SPSI_RC_095", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_096 {
            get {
                return ResourceManager.GetString("SPSI_RC_096", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_097 {
            get {
                return ResourceManager.GetString("SPSI_RC_097", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_098 {
            get {
                return ResourceManager.GetString("SPSI_RC_098", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_099 {
            get {
                return ResourceManager.GetString("SPSI_RC_099", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_100 {
            get {
                return ResourceManager.GetString("SPSI_RC_100", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_101 {
            get {
                return ResourceManager.GetString("SPSI_RC_101", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_102 {
            get {
                return ResourceManager.GetString("SPSI_RC_102", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_103 {
            get {
                return ResourceManager.GetString("SPSI_RC_103", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_104 {
            get {
                return ResourceManager.GetString("SPSI_RC_104", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_105 {
            get {
                return ResourceManager.GetString("SPSI_RC_105", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_106 {
            get {
                return ResourceManager.GetString("SPSI_RC_106", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_107 {
            get {
                return ResourceManager.GetString("SPSI_RC_107", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_108 {
            get {
                return ResourceManager.GetString("SPSI_RC_108", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_109 {
            get {
                return ResourceManager.GetString("SPSI_RC_109", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_110 {
            get {
                return ResourceManager.GetString("SPSI_RC_110", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_111 {
            get {
                return ResourceManager.GetString("SPSI_RC_111", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_112 {
            get {
                return ResourceManager.GetString("SPSI_RC_112", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_113 {
            get {
                return ResourceManager.GetString("SPSI_RC_113", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_115 {
            get {
                return ResourceManager.GetString("SPSI_RC_115", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_120 {
            get {
                return ResourceManager.GetString("SPSI_RC_120", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_121 {
            get {
                return ResourceManager.GetString("SPSI_RC_121", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_122 {
            get {
                return ResourceManager.GetString("SPSI_RC_122", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_130 {
            get {
                return ResourceManager.GetString("SPSI_RC_130", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_131 {
            get {
                return ResourceManager.GetString("SPSI_RC_131", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_132 {
            get {
                return ResourceManager.GetString("SPSI_RC_132", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_133 {
            get {
                return ResourceManager.GetString("SPSI_RC_133", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_134 {
            get {
                return ResourceManager.GetString("SPSI_RC_134", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_150 {
            get {
                return ResourceManager.GetString("SPSI_RC_150", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_200 {
            get {
                return ResourceManager.GetString("SPSI_RC_200", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_201 {
            get {
                return ResourceManager.GetString("SPSI_RC_201", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_202 {
            get {
                return ResourceManager.GetString("SPSI_RC_202", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_203 {
            get {
                return ResourceManager.GetString("SPSI_RC_203", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_204 {
            get {
                return ResourceManager.GetString("SPSI_RC_204", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_205 {
            get {
                return ResourceManager.GetString("SPSI_RC_205", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_206 {
            get {
                return ResourceManager.GetString("SPSI_RC_206", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_207 {
            get {
                return ResourceManager.GetString("SPSI_RC_207", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_208 {
            get {
                return ResourceManager.GetString("SPSI_RC_208", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_209 {
            get {
                return ResourceManager.GetString("SPSI_RC_209", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_251 {
            get {
                return ResourceManager.GetString("SPSI_RC_251", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_400 {
            get {
                return ResourceManager.GetString("SPSI_RC_400", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_401 {
            get {
                return ResourceManager.GetString("SPSI_RC_401", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_402 {
            get {
                return ResourceManager.GetString("SPSI_RC_402", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_403 {
            get {
                return ResourceManager.GetString("SPSI_RC_403", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_404 {
            get {
                return ResourceManager.GetString("SPSI_RC_404", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_405 {
            get {
                return ResourceManager.GetString("SPSI_RC_405", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_406 {
            get {
                return ResourceManager.GetString("SPSI_RC_406", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_407 {
            get {
                return ResourceManager.GetString("SPSI_RC_407", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_408 {
            get {
                return ResourceManager.GetString("SPSI_RC_408", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_751 {
            get {
                return ResourceManager.GetString("SPSI_RC_751", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_752 {
            get {
                return ResourceManager.GetString("SPSI_RC_752", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_753 {
            get {
                return ResourceManager.GetString("SPSI_RC_753", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_754 {
            get {
                return ResourceManager.GetString("SPSI_RC_754", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_755 {
            get {
                return ResourceManager.GetString("SPSI_RC_755", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_756 {
            get {
                return ResourceManager.GetString("SPSI_RC_756", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_757 {
            get {
                return ResourceManager.GetString("SPSI_RC_757", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_758 {
            get {
                return ResourceManager.GetString("SPSI_RC_758", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_759 {
            get {
                return ResourceManager.GetString("SPSI_RC_759", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_800 {
            get {
                return ResourceManager.GetString("SPSI_RC_800", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_801 {
            get {
                return ResourceManager.GetString("SPSI_RC_801", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_802 {
            get {
                return ResourceManager.GetString("SPSI_RC_802", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_809 {
            get {
                return ResourceManager.GetString("SPSI_RC_809", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_810 {
            get {
                return ResourceManager.GetString("SPSI_RC_810", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_811 {
            get {
                return ResourceManager.GetString("SPSI_RC_811", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_820 {
            get {
                return ResourceManager.GetString("SPSI_RC_820", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_821 {
            get {
                return ResourceManager.GetString("SPSI_RC_821", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_860 {
            get {
                return ResourceManager.GetString("SPSI_RC_860", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_867 {
            get {
                return ResourceManager.GetString("SPSI_RC_867", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_870 {
            get {
                return ResourceManager.GetString("SPSI_RC_870", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_871 {
            get {
                return ResourceManager.GetString("SPSI_RC_871", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_877 {
            get {
                return ResourceManager.GetString("SPSI_RC_877", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_878 {
            get {
                return ResourceManager.GetString("SPSI_RC_878", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_880 {
            get {
                return ResourceManager.GetString("SPSI_RC_880", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_881 {
            get {
                return ResourceManager.GetString("SPSI_RC_881", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_898 {
            get {
                return ResourceManager.GetString("SPSI_RC_898", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_899 {
            get {
                return ResourceManager.GetString("SPSI_RC_899", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_900 {
            get {
                return ResourceManager.GetString("SPSI_RC_900", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_901 {
            get {
                return ResourceManager.GetString("SPSI_RC_901", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_902 {
            get {
                return ResourceManager.GetString("SPSI_RC_902", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_903 {
            get {
                return ResourceManager.GetString("SPSI_RC_903", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_904 {
            get {
                return ResourceManager.GetString("SPSI_RC_904", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_905 {
            get {
                return ResourceManager.GetString("SPSI_RC_905", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_906 {
            get {
                return ResourceManager.GetString("SPSI_RC_906", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_907 {
            get {
                return ResourceManager.GetString("SPSI_RC_907", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_908 {
            get {
                return ResourceManager.GetString("SPSI_RC_908", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_909 {
            get {
                return ResourceManager.GetString("SPSI_RC_909", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_910 {
            get {
                return ResourceManager.GetString("SPSI_RC_910", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_911 {
            get {
                return ResourceManager.GetString("SPSI_RC_911", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_912 {
            get {
                return ResourceManager.GetString("SPSI_RC_912", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_920 {
            get {
                return ResourceManager.GetString("SPSI_RC_920", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_921 {
            get {
                return ResourceManager.GetString("SPSI_RC_921", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_922 {
            get {
                return ResourceManager.GetString("SPSI_RC_922", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_923 {
            get {
                return ResourceManager.GetString("SPSI_RC_923", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_924 {
            get {
                return ResourceManager.GetString("SPSI_RC_924", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_925 {
            get {
                return ResourceManager.GetString("SPSI_RC_925", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_926 {
            get {
                return ResourceManager.GetString("SPSI_RC_926", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_927 {
            get {
                return ResourceManager.GetString("SPSI_RC_927", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_928 {
            get {
                return ResourceManager.GetString("SPSI_RC_928", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_929 {
            get {
                return ResourceManager.GetString("SPSI_RC_929", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_937 {
            get {
                return ResourceManager.GetString("SPSI_RC_937", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_938 {
            get {
                return ResourceManager.GetString("SPSI_RC_938", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_939 {
            get {
                return ResourceManager.GetString("SPSI_RC_939", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_940 {
            get {
                return ResourceManager.GetString("SPSI_RC_940", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_941 {
            get {
                return ResourceManager.GetString("SPSI_RC_941", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_942 {
            get {
                return ResourceManager.GetString("SPSI_RC_942", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_943 {
            get {
                return ResourceManager.GetString("SPSI_RC_943", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_944 {
            get {
                return ResourceManager.GetString("SPSI_RC_944", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_950 {
            get {
                return ResourceManager.GetString("SPSI_RC_950", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_951 {
            get {
                return ResourceManager.GetString("SPSI_RC_951", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_952 {
            get {
                return ResourceManager.GetString("SPSI_RC_952", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_953 {
            get {
                return ResourceManager.GetString("SPSI_RC_953", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_954 {
            get {
                return ResourceManager.GetString("SPSI_RC_954", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_979 {
            get {
                return ResourceManager.GetString("SPSI_RC_979", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_980 {
            get {
                return ResourceManager.GetString("SPSI_RC_980", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_982 {
            get {
                return ResourceManager.GetString("SPSI_RC_982", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_984 {
            get {
                return ResourceManager.GetString("SPSI_RC_984", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_985 {
            get {
                return ResourceManager.GetString("SPSI_RC_985", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_994 {
            get {
                return ResourceManager.GetString("SPSI_RC_994", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_995 {
            get {
                return ResourceManager.GetString("SPSI_RC_995", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_996 {
            get {
                return ResourceManager.GetString("SPSI_RC_996", resourceCulture);
            }
        }
        
        internal static string SPSI_RC_999 {
            get {
                return ResourceManager.GetString("SPSI_RC_999", resourceCulture);
            }
        }
    }
}
