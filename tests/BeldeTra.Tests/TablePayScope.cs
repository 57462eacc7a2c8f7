/*
 * Swaps the global TablePay configuration for one test and builds the request and reply helpers
 * the tests share. Field initializers capture the current GlobalParams values before the
 * constructor replaces them, and Dispose writes those captured values back. The constructor
 * registers a fresh platform, derives settings from the saved ones, and starts a RestaurantPos on
 * TCP or on a folder, depending on the interface type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using ca.renvolia.SynoRex;
using RestaurantPosStandIn;

namespace BeldeTra.Tests
{
    /// <summary>
    /// The TablePay configuration of one test: a TablePay platform and a POS interface
    /// (TABLEPAYSetup, as PAYLinqSvc.LoadSettings fills it from the PT_* rows), the restaurant POS
    /// stand-in serving it; everything is put back on Dispose.
    /// </summary>
    internal sealed class TablePayScope : IDisposable
    {
        /// <summary>
        /// Initializers run before the constructor body, so these hold the values from before this
        /// scope changed anything.
        /// </summary>
        readonly TablePaySettings savedSetup = GlobalParams.TABLEPAYSetup;
        readonly RenvoliaPlatform savedPlatform = GlobalParams.TablePayPlatform;
        readonly Dictionary<string, RenvoliaPlatform> savedPlatforms = GlobalParams.Platforms;
        public readonly RestaurantPos Pos = new RestaurantPos();
        /// <summary>
        /// A new GUID in "N" form gives each scope its own folder under the temp path, so
        /// concurrent or leftover folders never collide.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "tablepay-" + Guid.NewGuid().ToString("N"));

        public TablePayScope(string interfaceType, string subType = "")
        {
            RenvoliaPlatform platform = new RenvoliaPlatform { ID = "TABLEPAYTEST", FileName = "none", SetPlatformAvailable = 2, SetPlatformEnabled = 2 };
            // Copies the saved map into a new case-insensitive dictionary, so adding the test
            // platform never touches the map that Dispose restores.
            GlobalParams.Platforms = new Dictionary<string, RenvoliaPlatform>(savedPlatforms, StringComparer.OrdinalIgnoreCase);
            GlobalParams.Platforms[platform.ID] = platform;
            GlobalParams.TablePayPlatform = platform;
            // Begins from the saved settings and overrides only the fields below. Every other
            // TablePay setting stays as it was.
            TablePaySettings setup = savedSetup;
            setup.Provider = platform.ID;
            setup.InterfaceType = interfaceType;
            setup.InterfaceType_SubType = subType;
            setup.PosIP = "127.0.0.1";
            setup.InterfaceFolder = Folder;
            setup.InterfaceFileNum = "0";
            // TCP interfaces take the port returned by ServeTcp(0, …) as PosPort. File-drop
            // interfaces watch Folder and leave PosPort unchanged, and any other type starts no
            // POS at all.
            switch (interfaceType)
            {
                case "PTREE": setup.PosPort = Pos.ServeTcp(0, Pos.StandardIP); break;
                case "NCC": setup.PosPort = Pos.ServeTcp(0, Pos.Ncc); break;
                case "PT_STD_FD": Pos.ServeFolder(Folder, Pos.StandardFileDrop); break;
                case "MAITRED": Pos.ServeFolder(Folder, Pos.MaitreD); break;
            }
            GlobalParams.TABLEPAYSetup = setup;
        }

        public static string Request(int requestType, string fields)
        {
            return "<TablePayRequest><RequestType>" + requestType + "</RequestType><TerminalIPAddress>127.0.0.1</TerminalIPAddress>" + fields + "</TablePayRequest>";
        }

        public static string Tag(string reply, string tag)
        {
            // A non-greedy, Singleline match returns the first element's text, even across
            // newlines. For example, Tag("<A><B>1</B></A>", "B") gives "1". A null reply is
            // treated as empty, and a missing tag gives null.
            Match m = Regex.Match(reply ?? "", "<" + tag + ">(.*?)</" + tag + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        public void Dispose()
        {
            // Stops the POS first, then puts back the settings, platform and platform map that
            // were captured at construction.
            Pos.Dispose();
            GlobalParams.TABLEPAYSetup = savedSetup;
            GlobalParams.TablePayPlatform = savedPlatform;
            GlobalParams.Platforms = savedPlatforms;
            // A missing folder raises DirectoryNotFoundException, which is an IOException, so
            // TCP-only scopes that never used the folder do not fail here.
            try { Directory.Delete(Folder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }
    }
}
