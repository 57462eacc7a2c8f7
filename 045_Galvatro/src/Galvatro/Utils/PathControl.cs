using System;
using System.Diagnostics;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Management;
using System.IO;
using System.Reflection;
using System.Collections.Generic;

namespace Galvatro.Utils
{
	public class PathControl
	{
		/// <summary>
		/// Formatted with the store number in D3 form, so store 1 gives "OfficeSystem001\"; the
		/// WithoutBackSlash twin is the registry value name read in ReadMySharesInRegistry.
		/// </summary>
		private const string kOfficeSystemFolderFmt = @"OfficeSystem{0}\";
		private const string kOfficeSystemFolderFmtWithoutBackSlash = @"OfficeSystem{0}";
        private const string kOfficeFolderFmt = @"Office{0}\";
        private const string kOfficeFolderFmtWithoutBackSlash = @"Office{0}";
		private const string kInboxFolderFmt = @"Inbox{0}\";
		private const string kOutboxFolderFmt = @"Outbox{0}\";
		private const string kHoldFolderFmt = @"Hold{0}\";
		private const string kBackupFolder = @"Backup\";

		private const string kGalvatroRootFolder = @"Galvatro\";

		private const string kLogFolder = @"Log\";
		private const string kGalvatroSharedRootFolder = @"Galvatro Shared\";
		private const string kVirtualStore = @"Local\VirtualStore\";
		/// <summary>
		/// "D3" pads to at least three digits: 1 gives "001", 42 gives "042", while 1234 stays
		/// "1234", so folder names grow beyond three digits instead of being truncated.
		/// </summary>
		private const string kStoreSizeFormat = "D3";
		private const string kTerminalSizeFormat = "D3";
        private const string kInbox901Folder = @"Inbox901\";
		public const string kLocalIni = "local.ini";
		public const string kDealerIni = "dealer.ini";
		public const string kPumpServerIni = "pumpsvr.ini";
		public const string kPosIni = "pos.ini";
		//file or folder name
		private const string kLvReceiptData = @"LvData\";
		private const string kLSolutionRestore = @"LSolutionRestore\";
		private const string kSolutionBackupFolder = @"Backup\";
		private const string kLRemoteData = @"LrData\";
		private const string kOfficeInternal = @"Internal\";
        private const string kOfficeInternalHO = @"InternalHO\";
		private const string kDriverFolder = @"Driver\";
		private const string kDriverUsesFolder = @"DrvUse\";
		private const string kLanguageFolder = @"Language\";

		private const string kSettingFolder = @"Ini\";
		private const string kEJRootFolder = @"Journal\";
		private const string kDataFolder = @"Data\";
		private const string kSFilesFolder = @"SFiles\";
		private const string kSilBackupFolder = @"SILBack\";
		private const string kHudgeDebugFolder = @"Debug\";
		private const string kBackUpFolder = @"Backup\";
		private const string kMergeFolder = @"Merge\";
		private const string kAddFolder = @"ADD\";
		private const string kImagesFolder = @"Images\";
		private const string kLAWFolder = @"LAW\";
		private const string kCertificatesFolder = @"Certs\";

		private const string kUNCPath = @"\\{0}\";
		private const string kLocalInbox = @"LocInBox\";
		private const string kLvReceipt = @"LvData\";
		private const string kInternalFolder = @"Internal\";
		private const string kRptFolder = @"RPT\";
		private const string kLogiLicenceService = @"Logilicence Service\";


		//file name
		private const string kServDicSuffix = "Dic.csv";
		private const string kServerIni = "Server.ini";
		private const string kPollingIni = "Polling.ini";
		private const string kConfigIni = "Config.ini";
		private const string kIpListIni = "IPList.ini";
		private const string kServiceIni = "Service.ini";
		private const string kLogiLicenceConfig = "LogiLicenceService.exe.config";
		private const string kGeneralIni = "General.ini";
		private const string kIniGeneral="General.ini";
		private const string kSystemIni="System.ini";
		private const string kSystemPal="System.pal";
		private const string kEmlDriver = "EmlDrv.dll";
		private const string kEJDll = "EJ2.dll";
		private const string kReadmeExe = "ReadMe.exe";
		private const string kFmtReadMeFileLang = "ReadMe_{0}.rtf";
		private const string kReadMeFileDefLang = "ReadMe.rtf";

		private const string kPOSDict = "filedesc.csv";
		private const string kBOSSDict = "ServDic.csv";
		private const string kPumpDict = "PumpSvrDic.csv";
		private const string kECRDict = "LR_Servdic.csv";

		private const string kIniExtension = ".ini";
		private const string kReportsFolder = @"Report\";

		private const string kHoldFolder =@"Hold\";

		private const string kTimeClockFolder = @"TimeClock\";
		private const string kTimeClockProgramFileFolder = @"Time Clock\";

        // Virtual del Flip Chart Images folder (as if were under OfficeNNN\):
        private const string kFlipChartFolder = @"FC\";

        private const string kLBPortable = @"Portable\";

        /// <summary>
        /// Cache used by GetPath, keyed by the UNC office path such as "\\POS1\Office001\", holding
        /// the resolved path returned for it; entries are added once and never replaced or removed
        /// for the life of the process.
        /// </summary>
        private static System.Collections.Generic.Dictionary<string, string> PreviousPaths = new System.Collections.Generic.Dictionary<string, string>();

        private const string kIniFolder = "Ini\\";
        private const string kRunOnceAtInstall = "Temp\\RunOnceAtInstall\\";

		public enum ApplicationDictionary
		{
			Pos = 0,
			Boss = 1,
			Pump = 2,
			Ecr = 3,
		}

		/// <summary>
		/// The member names themselves are used in file names by ReadmeFileName (fr gives
		/// "ReadMe_fr.rtf"), so renaming a member changes which file is looked for.
		/// </summary>
		public enum Language
		{
			fr = 0,
			en = 1,
			es = 2,
			defaultLanguage = 3,
		}

		public enum PlumFolders
		{
			Inbox = 0,
			OutBox = 1,
		}

		/// <summary>
		/// Values are cast to int and passed as the folder count to ApplicationToDataPath, so LBoss
		/// and Pos both keep the last folder name (1) and Plugins and Banks keep the parent folder
		/// name (2); equal values make these names interchangeable, e.g. ToString on a 1 may give
		/// either name.
		/// </summary>
		public enum SubFolderLevel
		{
			LBoss = 1,
			Pos = 1,
			Plugins = 2,
			Banks = 2,
		}

		/// <summary>
		/// Asks WMI for the share whose physical path equals local and, when exactly one matches,
		/// returns its UNC form "\\MACHINE\ShareName" in unc; otherwise unc is empty and the result
		/// false.
		/// </summary>
		private static bool TryGetLocalFromUncDirectory(string local, out string unc)
		{
			if (local == null ||
				local == "")
			{
				// The out parameter must be assigned before the method leaves, even by throwing,
				// which is why unc is set just before the exception.
				unc = "";
				throw new ArgumentNullException("local");
			}

			// Backslashes are doubled and single quotes escaped because WQL string literals treat
			// both as special; "C:\Data" is queried as 'C:\\Data'.
			ManagementObjectSearcher srch = new ManagementObjectSearcher("SELECT Name FROM Win32_share WHERE path ='" + local.Replace(@"\", @"\\").Replace("'", @"\'") + "'");
			// Get() is called twice, so the query runs once for the count and again for the
			// enumeration; zero or several matching shares both give false.
			if (srch.Get().Count == 1)
			{
				foreach (ManagementObject mng in srch.Get())
				{
					unc = (string)mng["Name"];
					unc = @"\\" + System.Environment.MachineName + @"\" + unc;
					return true;
				}
			}
			unc = "";
			return false;
		}

		private static string ServerNameFromUNCPath(string inUNCPath)
		{
			int idx = 0;

			string serverName = string.Empty;
			if (inUNCPath.StartsWith(@"\\"))
			{
				inUNCPath = inUNCPath.Remove(0, 1);
				idx = inUNCPath.IndexOf('\\');
				if (idx != 0)
				{
					serverName = inUNCPath.Substring(0, idx - 1);
				}
			}
			return serverName;
		}

		private static string lShareOfficeLocalPath = "";
        private static string lShareOfficeSystemLocalPath = "";
		/// <summary>
		/// Once true, ReadMySharesInRegistry is not called again, so the two share paths belong to
		/// the store number passed on the first SharedServerOfficeFolder or
		/// SharedServerOfficeSystemFolder call, whatever store later calls ask for.
		/// </summary>
		private static bool lAlreadyReadRegistry = false;
		/// <summary>
		/// Empty until AppDataPath stores a value; ApplicationPrivateFolder and the cached branch
		/// of ApplicationDataPath return it as it stands.
		/// </summary>
		private static string lApplicationDataPath = "";
		/// <summary>
		/// Reads the local paths of the OfficeNNN and OfficeSystemNNN shares from
		/// HKCU\Software\Galvatro\LocalPathOfShare, with NNN the D3-formatted store number, and
		/// marks the registry as read.
		/// </summary>
		private static void ReadMySharesInRegistry(string inPCName, int inStoreNumber)
		{
			RegistryKey currentUserRegedit = Registry.CurrentUser;

			// Registry.GetValue returns the "" default when the value is missing but null when the
			// key itself is missing; the IsNullOrEmpty checks in the callers handle both.
			lShareOfficeLocalPath = (string)Registry.GetValue(@"HKEY_CURRENT_USER\Software\Galvatro\LocalPathOfShare", string.Format(kOfficeFolderFmtWithoutBackSlash, inStoreNumber.ToString(kStoreSizeFormat)), "");
			lShareOfficeSystemLocalPath = (string)Registry.GetValue(@"HKEY_CURRENT_USER\Software\Galvatro\LocalPathOfShare", string.Format(kOfficeSystemFolderFmtWithoutBackSlash, inStoreNumber.ToString(kStoreSizeFormat)), "");

			lAlreadyReadRegistry = true;
		}

		public static string GalvatroSharedRootFolder()
		{
			// Path.Combine keeps the trailing backslash of the constant, giving the Common Files
			// folder plus "Galvatro Shared\".
			return Path.Combine(CommonFilesFolder(), kGalvatroSharedRootFolder);
		}

		private static string AssemblyDirectory()
		{
			// CodeBase is a file URI, so its path part is unescaped to turn sequences such as %20
			// back into spaces before the directory name is taken.
			UriBuilder uri = new UriBuilder(System.Reflection.Assembly.GetExecutingAssembly().CodeBase);
			return System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(uri.Path));
		}

		/// <summary>
		/// Maps a program folder or exe to a folder under the data root by keeping one folder name
		/// from its path. For "C:\Program Files\Galvatro\LBoss\LBoss.exe" with 1 the result is
		/// "&lt;data root&gt;LBoss\". With 2 it is "&lt;data root&gt;Galvatro\", the parent folder
		/// name only, not two levels.
		/// </summary>
		private static string ApplicationToDataPath(string inApplicationPathOrExe, int inFolderToKeep)
		{
			string tempPath = "";
			// A path with an extension is treated as a file and reduced to its folder; anything
			// else is taken as a folder, so a folder name containing a dot is also cut back one
			// level.
			if (Path.HasExtension(inApplicationPathOrExe))
			{
				tempPath = Path.GetDirectoryName(inApplicationPathOrExe);
			}
			else
			{
				tempPath = IncludeTrailingBackslash(inApplicationPathOrExe);
			}

			//remove last '\' if is there is one
			tempPath = ExcludeTrailingBackslash(tempPath);

			if (tempPath.EndsWith(@"\"))
			{
				tempPath = tempPath.Remove(0, 2);
			}

			//browse tempPath from end to beginning
			int indexCounter = 0;//folder level = 1
			int beginIndex = tempPath.Length - 1;
			int lastBackSlashPosition = 0;
			// Walks backwards counting backslashes; lastBackSlashPosition remembers the most
			// recent one passed before the counter reaches inFolderToKeep, which marks the end of
			// the name kept.
			for (; beginIndex <= tempPath.Length - 1 && beginIndex >= 0; beginIndex--)
			{
				if (tempPath[beginIndex] == '\\')
				{
					indexCounter++;

					if (indexCounter == inFolderToKeep)//select only needed string
					{
						break;
					}
					lastBackSlashPosition = beginIndex;
				}
			}

			// With no earlier backslash recorded, the kept name runs to the end of the string;
			// when the loop runs out, beginIndex is -1 and the name starts at index 0, so "LBoss"
			// with 1 gives "LBoss" and "C:\LBoss" with 2 gives "C:".
			if (lastBackSlashPosition == 0)
			{
				lastBackSlashPosition = tempPath.Length - beginIndex - 1;
			}
			else
			{
				lastBackSlashPosition = lastBackSlashPosition - beginIndex - 1;
			}

			// For "C:\P\Galvatro\LBoss" and 1, the last backslash is at 13, beginIndex stops
			// there, length is 19-13-1 = 5, giving "LBoss".
			tempPath = tempPath.Substring(beginIndex + 1, lastBackSlashPosition);

			tempPath = IncludeTrailingBackslash(GalvatroDataRootFolder() + tempPath);

			return tempPath;
		}

		/// <summary>
		/// Retourne le chemin jusqu'au dossier "Programme" sous Windows Vista - Seven (attention à la langue!)
		/// </summary>
		/// <returns></returns>
		private static string StartMenuProgramsFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs);
		}

		private static string UserApplicationDataFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
		}

		/// <summary>
		/// Retourne les "ProgramData" sous Windows Vista - Seven (attention à la langue!)
		/// </summary>
		/// <returns></returns>
		private static string ApplicationDataFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
		}

		private static string ProgramFilesFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
		}

		/// <summary>
		/// Retourne les "Common Files" sous Windows Vista - Seven (attention à la langue!)
		/// </summary>
		/// <returns></returns>
		private static string CommonFilesFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles);
		}

		private static string UserProfileFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
		}

		private static string UserMyDocumentsFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
		}

		private static string UserMyPicturesFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures);
		}

		private static string UserInternetCacheTemporaryFolder()
		{
			return System.Environment.GetFolderPath(System.Environment.SpecialFolder.InternetCache);
		}

		public static string IncludeTrailingBackslash(string value)
		{
			if (value.EndsWith(@"\") == false)
			{
				value += @"\";
			}
			return value;
		}

		public static string ExcludeTrailingBackslash(string value)
		{
			if (value.EndsWith(@"\") == true)
			{
				value = value.Remove(value.Length - 1, 1);
			}
			return value;
		}

        /// <summary>
        /// The CommonApplicationData folder plus "Galvatro\", always ending in a backslash;
        /// ApplicationToDataPath, ApplicationDataPath, LocalOfficeSystemFolder and
        /// LSolutionRestoreDataFolder all build on it.
        /// </summary>
        public static string GalvatroDataRootFolder()
        {
            return IncludeTrailingBackslash(ApplicationDataFolder()) + kGalvatroRootFolder;
        }

		public static string VirtualStore()
		{
			// Appends Local\VirtualStore\ to the roaming application data folder after removing an
			// upper-case "ROAMING\" segment, and returns the result only when that directory
			// exists, otherwise an empty string.
			string tmp = IncludeTrailingBackslash(UserApplicationDataFolder());
            if (tmp.ToUpper().Contains("ROAMING\\"))
            {
                tmp = tmp.Replace("ROAMING\\", "");
            }
			tmp += kVirtualStore;
			if (Directory.Exists(tmp))
			{
				return tmp;
			}
			else
			{
				return "";
			}
		}

		/// <summary>
		/// Office folder on the local machine
		/// </summary>
		/// <param name="inStoreNumber"></param>
		/// <returns>e.g. C:\Documents and Settings\All Users\Application Data\Galvatro\Office901 </returns>
        public static string OfficeFolder(int inStoreNumber)
        {
			return OfficeFolder(System.Environment.MachineName, inStoreNumber);
        }

        public static string OfficeFolder(int inStoreNumber, bool inForceUNCPath)
        {
            return OfficeFolder(System.Environment.MachineName, inStoreNumber, inForceUNCPath);
        }

        /// <summary>
        /// particular machine office folder
        /// </summary>
        /// <param name="inMachineName"></param>
        /// <param name="inStoreNumber"></param>
        /// <returns></returns>
        public static string OfficeFolder(string inMachineName, int inStoreNumber)
        {
            return OfficeFolder(inMachineName, inStoreNumber, false);
        }

        /// <summary>
        /// Builds "\\MACHINE\OfficeNNN\" with the machine name upper-cased; with inForceUNCPath
        /// that UNC path is returned as is, otherwise GetPath returns the cached or resolved path
        /// for it.
        /// </summary>
        public static string OfficeFolder(string inMachineName, int inStoreNumber, bool inForceUNCPath)
        {
            if (string.IsNullOrEmpty(inMachineName))
            {
                throw new ArgumentNullException(inMachineName);
            }

            inMachineName = inMachineName.ToUpper();

            string storeName = string.Format(kOfficeFolderFmt, inStoreNumber.ToString(kStoreSizeFormat));

            // For machine "pos1" and store 1 this gives "\\POS1\Office001\", which is also the
            // PreviousPaths key, so the same machine and store always reuse one cache entry.
            string uncPath = Path.Combine("\\\\" + inMachineName, storeName);
            string ret = string.Empty;
            
            if (inForceUNCPath)
            {
                ret = uncPath;
            }
            else
            {
                ret = GetPath(inMachineName, uncPath);
            }

            return ret;
        }

		/// <summary>
		/// Remote Inbox folder on machine name.
		/// POS chips and BOSS with version before 500 do not support UNC filename, need to map the physical folder instead
		/// </summary>
		/// <param name="inMachineName"></param>
		/// <param name="inStoreNumber"></param>
		/// <param name="TerminalNumber"></param>
		/// <returns></returns>
		public static string RemoteInboxFolder(string inMachineName, int inStoreNumber, int TerminalNumber)
		{
            return Path.Combine(OfficeFolder(inMachineName, inStoreNumber), string.Format(kInboxFolderFmt, TerminalNumber.ToString(kTerminalSizeFormat)));
		}

        public static string RemoteOutFolder(string inMachineName, int inStoreNumber, int TerminalNumber)
        {
            return Path.Combine(OfficeFolder(inMachineName, inStoreNumber), string.Format(kOutboxFolderFmt, TerminalNumber.ToString(kTerminalSizeFormat)));
        }

		//Inbox901
		public static string Inbox901Folder(string inMachineName, int inStoreNumber)
		{
            return Path.Combine(OfficeFolder(inMachineName, inStoreNumber), kInbox901Folder);
        }

        /// <summary>
        /// return the path saved for the key; if none was saved yet, resolves it (physical path on this machine, the key itself otherwise) and saves it
        /// </summary>
        /// <param name="inMachineName">Machine name the path belongs to</param>
        /// <param name="lvKey">UNC path, used as key of the saved paths</param>
        /// <returns></returns>
        private static string GetPath(string inMachineName, string lvKey)
        {
            string lvPath;

            if (PreviousPaths.ContainsKey(lvKey))
            {
                lvPath = PreviousPaths[lvKey];
            }
            else
            {
                // Only the local machine is resolved to a physical folder; a remote machine keeps
                // its UNC path, so no WMI call is made for remote names here.
                if (inMachineName.Equals(Environment.MachineName, StringComparison.InvariantCultureIgnoreCase))
                {
                    lvPath = PathControl.GetPhysicalPath(lvKey);
                }
                else
                {
                    lvPath = lvKey;
                }

                // Whatever GetPhysicalPath returns, including its "ERROR:" strings, is stored and
                // handed back on every later call with the same key.
                PreviousPaths.Add(lvKey, lvPath);
            }

            return lvPath;
        }

 
		public static string ClassLibraryPath(string inPathAndExecutable, SubFolderLevel inSubFolderLevel)
		{
			return ApplicationToDataPath(inPathAndExecutable, (int)inSubFolderLevel);
		}

		public static string ClassLibraryLogPath(string inPathAndExecutable, SubFolderLevel inSubFolderLevel)
		{
			return ApplicationToDataPath(inPathAndExecutable, (int)inSubFolderLevel) + kLogFolder;
		}

		public static string ClassLibraryLogFileName(string inPathAndExecutable, SubFolderLevel inSubFolderLevel)
		{
			// For "C:\Program Files\Galvatro\LBoss\LBoss.exe" with Pos this gives "<data
			// root>LBoss\Log\LBoss.log".
			return ClassLibraryLogPath(inPathAndExecutable, inSubFolderLevel) + System.IO.Path.GetFileNameWithoutExtension(inPathAndExecutable) + ".log";
		}

		/// <summary>
		/// A null argument falls back to the executing assembly's location; a name ending in ".exe"
		/// in any case is reduced to its folder, any other value is made absolute and kept whole,
		/// and the result ends with a backslash.
		/// </summary>
		public static string ApplicationPath(string inApp)
        {
            if (inApp == null)
            {
                inApp = System.IO.Path.GetFullPath(System.Reflection.Assembly.GetExecutingAssembly().Location);
            }

			if (inApp.ToLower().EndsWith(".exe"))
			{
				inApp = System.IO.Path.GetDirectoryName(inApp);
			}
			else
			{
				inApp = System.IO.Path.GetFullPath(inApp);
			}

			return IncludeTrailingBackslash(inApp);
		}

		public static string ApplicationPath()
		{
            return ApplicationPath(null);
		}

		
		/// <summary>
		/// Computes the data folder of the running program once and caches it in
		/// lApplicationDataPath; later calls return the cached value whatever inFolderToKeep they
		/// pass, unless inForceIt recomputes and overwrites it.
		/// </summary>
		public static string AppDataPath(int inFolderToKeep, bool inForceIt)
		{
			if (inForceIt || ((lApplicationDataPath == "")))
			{
				string wkPath = ApplicationPath(null);
				return lApplicationDataPath = ApplicationToDataPath(wkPath, inFolderToKeep);
			}
			return lApplicationDataPath;
		}

		public static string ApplicationDataPath(string inAppFolder, int inNumberOfDirectoriesToKeep)
		{
			// null differs from "", so calls passing null always recompute; only an empty
			// inAppFolder can return the cached value, and this method never writes
			// lApplicationDataPath itself.
			if ((lApplicationDataPath == "" || inAppFolder != ""))
			{
				if (inAppFolder == null)
				{
					inAppFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
				}
				else
				{
					if (inAppFolder.ToLower().EndsWith(".exe"))
					{
						inAppFolder = System.IO.Path.GetDirectoryName(inAppFolder);
					}
					else
					{
						inAppFolder = System.IO.Path.GetFullPath(inAppFolder);
					}
				}

				if (inAppFolder.EndsWith(@"\"))
				{
					inAppFolder = inAppFolder.Remove(inAppFolder.Length - 1, 1);
				}

				string wkPath = String.Empty;
				string wkAppFolder = inAppFolder;
				int counter = 0;
				int idx = 0;

				// Keeps the last inNumberOfDirectoriesToKeep folder names in order. For
				// "C:\Apps\Galvatro\LBoss" with 2 this gives "Galvatro\LBoss\", and with a count
				// above the depth it keeps the drive too ("C:\Apps\...").
				for (; ((counter < inNumberOfDirectoriesToKeep) && (wkAppFolder != string.Empty)); counter++)
				{
					idx = wkAppFolder.LastIndexOf(@"\");
					// idx of 0 or -1 means no backslash is left past the first character, so the
					// whole remainder, such as the drive "C:", is kept and the loop ends.
					if (idx > 0)
					{
						wkPath = wkAppFolder.Substring(idx + 1) + @"\" + wkPath;
						wkAppFolder = wkAppFolder.Substring(0, idx);
					}
					else
					{
						wkPath = wkAppFolder + @"\" + wkPath;
						wkAppFolder = String.Empty;
					}
				}

				// Path.Combine joins the data root with the kept names, e.g. "<data
				// root>Galvatro\LBoss\" for two folders kept.
				return System.IO.Path.Combine(GalvatroDataRootFolder(), wkPath.ToString());
			}
			return lApplicationDataPath;
		}

		public static string ApplicationDataPath(int inNumberOfDirectoriesToKeep)
		{
            return ApplicationDataPath(null, inNumberOfDirectoriesToKeep);
		}

		public static string ApplicationDataPath(string inAppFolder)
		{
			return ApplicationDataPath(inAppFolder, 1);
		}

		public static string ApplicationDataPath()
		{
            return ApplicationDataPath(null);
		}

		/// <summary>
		/// Returns only what AppDataPath cached, so it is an empty string until AppDataPath has run
		/// at least once.
		/// </summary>
		public static string ApplicationPrivateFolder()
		{
			return lApplicationDataPath;
		}

		public static string ApplicationSettingFolder()
		{
            return AppDataPath(1, false) + kIniFolder;
        }

		public static string ApplicationLanguageFolder()
		{
            return ApplicationPath(null) + kLanguageFolder;
		}

		public static string ApplicationDriverFolder()
		{
            return AppDataPath(1, false) + kDriverFolder;
		}

		public static string ApplicationDriverUsesFolder()
		{
			return AppDataPath(1, false) + kDriverUsesFolder;
		}

		public static string ApplicationSFilesFolder()
		{
            return AppDataPath(1, false) + kSFilesFolder;
		}

		public static string ApplicationSilBackupFolder()
		{
			return AppDataPath(1, false) + kSilBackupFolder;
		}

		public static string ApplicationEJRootFolder()
		{
			return AppDataPath(1, false) + kEJRootFolder;
		}

		public static string ApplicationLocalDataFolder()
		{
			return AppDataPath(1, false) + kDataFolder;
		}

		public static string ApplicationHudgeDebugFolder()
		{
			return AppDataPath(1, false) + kHudgeDebugFolder;
		}

		public static string ApplicationIniName()
		{
			// Depends on the cached folder, so before AppDataPath has run the name has no folder,
			// e.g. just "LBoss.ini".
			return ApplicationPrivateFolder() + System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) + kIniExtension;
		}

		/// <summary>
		/// An empty or null folder uses the running program's cached data folder; a given folder is
		/// mapped by its last folder name, so "C:\X\LBoss" gives "&lt;data
		/// root&gt;LBoss\local.ini".
		/// </summary>
		public static string LocalIniFile(string inLBossFolder)
		{
			if (string.IsNullOrEmpty(inLBossFolder))
			{
				return AppDataPath(1, false) + kLocalIni;
			}
			else
			{
				return ApplicationToDataPath(inLBossFolder, 1) + kLocalIni;
			}
		}

		public static string LocalIniFile()
		{
            return LocalIniFile(null);
		}

		public static string CertificatesFolder()
		{
            return ApplicationPath(null) + kCertificatesFolder;
		}

		/// <summary>
		/// Returns the text after the last backslash once a trailing one is removed: "C:\A\B\"
		/// gives "B"; with no backslash, LastIndexOf gives -1, nothing is removed and the input is
		/// returned as is.
		/// </summary>
		public static string GetLastFolderName(string inFolder)
		{
			if (inFolder.EndsWith(@"\"))
			{
				inFolder = inFolder.Remove(inFolder.Length - 1, 1);
			}
			inFolder = inFolder.Remove(0, inFolder.LastIndexOf(@"\") + 1);
			return inFolder;
		}

        public static string ApplicationLogFolder(bool inUseSubFolder)
        {
            if (inUseSubFolder)
            {
                return AppDataPath(1, false) + kLogFolder;
            }
            else
            {
                return AppDataPath(1, false);
            }
        }

        public static string ApplicationLogFolderAndFileName(bool inUseSubFolder)
        {
            return ApplicationLogFolder(inUseSubFolder) + System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) + ".log";
        }

		/// <summary>
		/// Galvatro\LBoss\local.ini
		/// </summary>
		/// <returns></returns>
		public static string ApplicationLocalIni()
		{
            // Uses ApplicationDataPath with one folder kept, recomputed on each call from the
            // executing assembly instead of the AppDataPath cache.
            return ApplicationDataPath(null) + kLocalIni;
		}

		/// <summary>
		/// Galvatro\Office001\dealer.ini
		/// </summary>
		/// <param name="inStoreNumber"></param>
		/// <returns></returns>
		public static string ApplicationDealerIni(int inStoreNumber)
        {
            return OfficeFolder(inStoreNumber) + kDealerIni;
		}

		public static string ApplicationPosIni()
		{
            return ApplicationDataPath(null) + kPosIni;
		}

		public static string EmlDrive()
		{
            return ApplicationPath(null) + kEmlDriver;
		}

		public static string EJDll()
		{
            return ApplicationPath(null) + kEJDll;
		}

		public static string ReadmeExe()
		{
            return ApplicationPath(null) + kReadmeExe;
		}

		/// <summary>
		/// Tries "ReadMe_&lt;language&gt;.rtf", then "ReadMe.rtf", in the program folder; if
		/// neither exists an empty string is returned, so defaultLanguage always ends on the plain
		/// file or "".
		/// </summary>
		public static string ReadmeFileName(Language inLanguage)
		{
            string tmpName = ApplicationPath(null) + string.Format(kFmtReadMeFileLang, inLanguage.ToString());
            if (File.Exists(tmpName) == false)
            {
                tmpName = ApplicationPath(null) + kReadMeFileDefLang;
            }
            if (File.Exists(tmpName) == false)
            {
                return "";
            }
            return tmpName;
		}

		public static string ApplicationServerDictionary(ApplicationDictionary inAppDictionary)
		{
			// Any value outside the four members returns an empty string instead of throwing.
			switch (inAppDictionary)
			{
				case ApplicationDictionary.Pos:
                    return ApplicationPath(null) + kPOSDict;
				case ApplicationDictionary.Boss:
                    return ApplicationPath(null) + kBOSSDict;
				case ApplicationDictionary.Pump:
                    return ApplicationPath(null) + kPumpDict;
				case ApplicationDictionary.Ecr:
                    return ApplicationPath(null) + kECRDict;
				default:
					return "";
			}
		}

		public static string ApplicationIPListIniFile()
		{
            return ApplicationPath(null) + kIpListIni;
		}


		public static string GetTemporaryDirectory()
		{
            return GetTemporaryDirectory(null);
		}

		/// <summary>
		/// A sub folder gets a trailing backslash and loses one leading backslash: "\Work" becomes
		/// "Work\" and the result is the Internet cache folder plus "\Work\"; null or empty gives
		/// the cache folder plus "\".
		/// </summary>
		public static string GetTemporaryDirectory(string inSubFolder)
		{
			if (string.IsNullOrEmpty(inSubFolder) == false)
			{
				inSubFolder = IncludeTrailingBackslash(inSubFolder);
			}
			if (string.IsNullOrEmpty(inSubFolder) == false && inSubFolder.Length > 1 && inSubFolder.StartsWith(@"\") == true)
			{
				inSubFolder = inSubFolder.Substring(1);
			}
			return UserInternetCacheTemporaryFolder() + @"\" + inSubFolder;
		}

		public static string OfficeInboxFolder(int inStoreNumber, int inTerminalNumber)
		{
			return Path.Combine(OfficeFolder(inStoreNumber), string.Format(kInboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat)));
		}

		public static string OfficeOutboxFolder(int inStoreNumber, int inTerminalNumber)
		{
			return Path.Combine(OfficeFolder(inStoreNumber), string.Format(kOutboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat)));
		}

		public static string OfficeHoldFolder(int inStoreNumber, int inTerminalNumber)
		{
			return Path.Combine(OfficeFolder(inStoreNumber), string.Format(kHoldFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat)));
		}

		public static string LocalOfficeSystemFolder(int inStoreNumber)
		{
			// Always a path under the local data root, with no UNC or registry lookup, e.g. "<data
			// root>OfficeSystem001\".
			return GalvatroDataRootFolder() + string.Format(kOfficeSystemFolderFmt, inStoreNumber.ToString(kStoreSizeFormat));
		}

        public static string LocalBackupFolder()
        {
            return AppDataPath(1, false) + kBackUpFolder;
        }

		public static string OfficeBackupFolder(int inStoreNumber)
		{
            return OfficeFolder(inStoreNumber) + kBackUpFolder;
		}

		public static string OfficeInternalFolder(int inStoreNumber)
		{
			return OfficeFolder(inStoreNumber) + kOfficeInternal;
		}

        public static string OfficeInternalHOFolder(int inStoreNumber)
        {
            return OfficeInternalHOFolder(System.Environment.MachineName, inStoreNumber);
        }

        public static string OfficeInternalHOFolder(string inMachineName, int inStoreNumber)
        {
            return System.IO.Path.Combine(OfficeFolder(inMachineName, inStoreNumber), kOfficeInternalHO);
        }

		public static string LocalAddFolder()
		{
            return AppDataPath(1, false) + kAddFolder;
		}

		public static string LocalImagesFolder()
		{
            return AppDataPath(1, false) + kImagesFolder;
		}

		public static string LocalLAWFolder()
		{
            return AppDataPath(1, false) + kLAWFolder;
		}

		public static string LocalInboxFolder()
		{
			return AppDataPath(1, false) + kLocalInbox;
		}

		//used to find the local path from a UNC path
		public static string GetPhysicalPath(string uncPath)
		{
            string lvRetPath = string.Empty;

			try
			{
				// Removing every "\\" leaves "POS1\Office001\..." so element 0 is the machine and
				// element 1 the share name after splitting.
				uncPath = uncPath.Replace(@"\\", "");

                string[] pathArray = uncPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);

				//note index 1 ShareName is case insensitive
				if (pathArray.Length < 2)
				{
					// Fewer than two elements means no share name was given, e.g. "\\POS1".
					return "ERROR: COULD NOT RESOLVE UNC PATH: " + uncPath + "]";
				}
				
				if (string.Compare(pathArray[0], Environment.MachineName, true) == 0)
				{
                    // On this machine the share name is mapped straight to the folder of the same
                    // name under the Galvatro data root, with no WMI call; elements after the
                    // share name are not appended in this branch and the result has no trailing
                    // backslash.
                    lvRetPath = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), kGalvatroRootFolder), pathArray[1]);
				}
				else
				{
					// remote share
					//Relies on Win32_Share
					ManagementScope NetworkScope = new ManagementScope(@"\\" + pathArray[0] + @"\root\cimv2");
					// Queries the remote machine's root\cimv2 namespace for the share's local
					// path, escaping single quotes in the name for the WQL literal.
					SelectQuery query = new SelectQuery("Select path From Win32_Share Where Name = '" + pathArray[1].Replace("'", @"\'") + "'");
					ManagementObjectSearcher Searcher = new ManagementObjectSearcher(NetworkScope, query);
					string pathname = string.Empty;
					// If several shares match, the last one enumerated wins; if none match,
					// pathname stays empty and only the extra segments are appended below.
					foreach (ManagementObject result in Searcher.Get())
					{
						pathname = result["path"].ToString();
					}
					// Sub folders after the share are re-appended, so "\\SRV\Office001\Inbox001"
					// with share path "D:\Data\Office001" gives "D:\Data\Office001\Inbox001\".
					if (pathArray.Length > 2)
					{
						for (int i = 2; i < pathArray.Length; i++)
						{
							pathname = pathname.EndsWith(@"\") ? pathname + pathArray[i] : pathname + @"\" + pathArray[i];
						}
					}

					lvRetPath = IncludeTrailingBackslash(pathname);
				}
				
				return lvRetPath;
			}
			catch (Exception ex)
			{
				// Any failure, such as an unreachable machine or a denied WMI connection, is
				// returned as "ERROR:" plus the exception message.
				return "ERROR:" + ex.Message;
			}
		}

		/// <summary>
		/// Returns the registry-recorded local path of this machine's OfficeNNN share when inPCName
		/// is this machine and that path is set, otherwise "\\PC\OfficeNNN\" from UNCOfficeFolder.
		/// </summary>
		public static string SharedServerOfficeFolder(string inPCName, int inStoreNumber)
		{
			if (lAlreadyReadRegistry == false)
			{
				ReadMySharesInRegistry(inPCName, inStoreNumber);
			}

			// The names are compared after upper-casing, so "pos1" matches a machine named "POS1".
			if (inPCName.ToUpper() == Environment.MachineName.ToUpper() && !string.IsNullOrEmpty(lShareOfficeLocalPath))
			{
				return IncludeTrailingBackslash(lShareOfficeLocalPath);
			}				
			else
			{
				return UNCOfficeFolder(inPCName, inStoreNumber);
			}
		}

		public static string UNCOfficeFolder(string inPCName, int inStoreNumber)
		{
			// No machine name check or registry lookup is made: store 7 on "SRV" always gives
			// "\\SRV\Office007\".
			return string.Format(kUNCPath, inPCName) + string.Format(kOfficeFolderFmt, inStoreNumber.ToString(kStoreSizeFormat));
		}

		public static string SharedServerImagesFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kImagesFolder;
		}

		public static string SharedServerSettingsFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kSettingFolder;
		}

		public static string SharedServerInternalFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kInternalFolder;
		}

		public static string SharedServerSFilesFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kSFilesFolder;
		}

		public static string SharedServerFCImagesFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kFlipChartFolder;
		}

		public static string SharedServerADDFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kAddFolder;
		}

		public static string SharedServerJournalFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kEJRootFolder;
		}

		public static string SharedServerRPTFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kRptFolder;
		}
		#region Inbox/Outbox

        public static string SharedServerInbox901Folder(string inPCName, int inStoreNumber)
        {
            // The integer 901 is formatted directly, giving "Inbox901\"; it has three digits
            // already, so the D3 padding used elsewhere would give the same name.
            return SharedServerOfficeFolder(inPCName, inStoreNumber) + string.Format(kInboxFolderFmt, 901);
        }

		public static string SharedServerOutbox901Folder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + string.Format(kOutboxFolderFmt, 901);
		}

		/// <summary>
		/// remote inbox folder of machine name, used PathControl.SharedServerOfficeFolder
		/// </summary>
		/// <param name="inPCName">Machine Name</param>
		/// <param name="inStoreNumber">Store Number</param>
		/// <param name="inTerminalNumber">Terminal Number</param>
		/// <returns></returns>
		public static string SharedServerInboxFolder(string inPCName, int inStoreNumber, int inTerminalNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + string.Format(kInboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
		}

		public static string SharedServerOutboxFolder(string inPCName, int inStoreNumber, int inTerminalNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + string.Format(kOutboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
		}

		public static string SharedServerReportInboxFolder(string inPCName, int inStoreNumber, int inTerminalNumber)
		{
			return SharedServerInboxFolder(inPCName, inStoreNumber, inTerminalNumber) + kReportsFolder;
		}

		#endregion

		public static string SharedServerSFileConfigIni(string inPCName, int inStoreNumber)
		{
			return SharedServerSFilesFolder(inPCName, inStoreNumber) + kConfigIni;
		}

		public static string SharedServerBackupFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kBackUpFolder;
		}

        public static string SharedServerMergerFolder(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kMergeFolder;
		}

		public static string SharedServerOfficeIniFile(string inPCName, int inStoreNumber)
		{
			return SharedServerOfficeFolder(inPCName, inStoreNumber) + kServerIni;
		}

		public static string SharedServerOfficeSystemIniPalFile(string inPCName, int inStoreNumber)
		{
			// System.ini in the shared Ini folder is preferred; System.pal is used only when
			// System.ini is missing, and a FileNotFoundException is thrown when neither exists.
			string tmp = SharedServerOfficeFolder(inPCName, inStoreNumber) + kSettingFolder + kSystemIni;
			if (File.Exists(tmp) == false)
			{
				tmp = SharedServerOfficeFolder(inPCName, inStoreNumber) + kSettingFolder + kSystemPal;
			}
			if (File.Exists(tmp) == false)
			{
				throw new FileNotFoundException("System,(Ini or Pal) not found!");
			}
			return tmp;
		}

		public static string SharedServerOfficeTimeClockFolder(int inStoreNumber)
		{
            // Resolves through the local OfficeFolder, cached by PreviousPaths, not through the
            // registry share path used by the other SharedServer* helpers.
            return Path.Combine(OfficeFolder(inStoreNumber), kTimeClockFolder);
		}

        public static string SharedServerOfficeTimeClockFolder(int inStoreNumber, bool inForceUNCPath)
        {
            return OfficeFolder(inStoreNumber, inForceUNCPath) + kTimeClockFolder;
        }

		/// <summary>
		/// Same choice as SharedServerOfficeFolder but for the OfficeSystemNNN share: the registry
		/// local path on this machine when set, else "\\PC\OfficeSystemNNN\".
		/// </summary>
		public static string SharedServerOfficeSystemFolder(string inPCName, int inStoreNumber)
		{
			if (lAlreadyReadRegistry == false)
			{
				ReadMySharesInRegistry(inPCName, inStoreNumber);
			}

            if (inPCName.ToUpper() == Environment.MachineName.ToUpper() && !string.IsNullOrEmpty(lShareOfficeSystemLocalPath))
			{
                return IncludeTrailingBackslash(lShareOfficeSystemLocalPath);
			}
			else
			{
				return string.Format(kUNCPath, inPCName) + string.Format(kOfficeSystemFolderFmt, inStoreNumber.ToString(kStoreSizeFormat));
			}
		}

		public static string PlumFolder(int inStoreNumber, int inTerminalNumber, PlumFolders inFolderType)
		{
			switch (inFolderType)
			{
				case PlumFolders.Inbox:
					return OfficeFolder(inStoreNumber) + string.Format(kInboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
				case PlumFolders.OutBox:
					return OfficeFolder(inStoreNumber) + string.Format(kOutboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
			}
			// Reached only for a value outside the two enum members, which gives null instead of
			// an empty string.
			return null;
		}


		public static string LvReceiptDataFolder()
		{
            return ApplicationDataPath(null) + kLvReceiptData;
		}

		/// <summary>
		/// Terminal 3 gives "&lt;LvData folder&gt;Inbox003\", under the receipt folder of the
		/// running program.
		/// </summary>
		public static string LvReceiptInboxDataFolder(int inTerminalNumber)
		{
			return LvReceiptDataFolder() + string.Format(kInboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
		}

		public static string LvReceiptOutboxDataFolder(int inTerminalNumber)
		{
			return LvReceiptDataFolder() + string.Format(kOutboxFolderFmt, inTerminalNumber.ToString(kTerminalSizeFormat));
		}

        public static string LSolutionRestoreDataFolder()
        {
           return GalvatroDataRootFolder() + kLSolutionRestore; 
        }

        public static string LogiLicenceConfigFile()
        {
            // Builds "<Program Files>\Galvatro\Logilicence Service\LogiLicenceService.exe.config".
            return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Galvatro\" + kLogiLicenceService + PathControl.kLogiLicenceConfig;
        }

        public static string RunOnceAtInstallFolder()
        {
            // Gives "<local application data>\Temp\RunOnceAtInstall\" for the current user.
            return System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\\" + kRunOnceAtInstall;
        }

        /// <summary>
        /// Retourne le répertoire complet du dossier LBOSS (Program files\Galvatro\LBOSS)
        /// </summary>
        /// <returns>le chaîne de caractère du dossier LBOSS</returns>
        public static string GetLBOSSFolder()
        {

            return ProgramFilesFolder() + @"\Galvatro\LBOSS\";
        }
	}

}
