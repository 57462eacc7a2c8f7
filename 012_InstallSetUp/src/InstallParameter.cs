/*
 * Defines shared installer settings: integer constants for .NET Framework releases, a minimum
 * version equal to the 4.5 constant, and mutable static fields for the SQL type, destination
 * folder, uninstall flag and web client ID.
 */
namespace InstallSetUp

{
    public static class InstallParameter
    {
        public const int __DOTNET_45 = 378389;
        public const int __DOTNET_451 = 378675;
        public const int __DOTNET_452 = 379893;
        public const int __DOTNET_456 = 393295;
        public const int __DOTNET_46 = 394254;
        public const int __DOTNET_461 = 394254;
        public const int __DOTNET_462 = 394802;
        public const int __DOTNET_47 = 460798;

        public const int DOTNET_MINIMUM_VERSION = __DOTNET_45;
        public static int SQLType = 0;
        public static string DestinationFolder = "";
        public static bool UnInstallPreviousMireno = false;
        public static string WebClientID = "";
    }
}
