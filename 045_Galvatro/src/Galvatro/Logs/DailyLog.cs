/*
 * Writes a log that moves to a new file each day, placed under month and day subfolders of the
 * given folder. Constructors default to 60 days, no temp folder, no exceptions and non-web, check
 * the arguments, and pass on to InitializeLog. When WrapLogFileIfRequired sees a calendar date
 * different from LastDateTimeWrite, it calls CleanUpOldFiles and then CreateNewFile.
 */
using System;
using System.IO;
using Galvatro.Logs;

namespace Galvatro.Logs
{
    public class DailyLog: LogBase
    {
        /// <summary>
        /// Reason passed to CreateNewFile when the date changes.
        /// </summary>
        private const string kNewFileReason = "Reason: File must change every day";
        /// <summary>
        /// The full-name overloads split the name with Path.GetDirectoryName and Path.GetFileName;
        /// a bare file name gives an empty folder, which is rejected.
        /// </summary>
        public DailyLog(string inFullFileName)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), 60, false, false, false)
        {
        }
   
        public DailyLog(string inFullFileName, int inDaysToKeepLog)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), inDaysToKeepLog, false, false, false)
        {
        }

        public DailyLog(string inFullFileName, bool inAllowTempFolder)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), 60, inAllowTempFolder, false, false)
        {
        }
        
        public DailyLog(string inFullFileName, int inDaysToKeepLog, bool inAllowTempFolder)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), inDaysToKeepLog, inAllowTempFolder, false, false)
        {
        }

        public DailyLog(string inPath, string inLogFileName)
            : this(inPath, inLogFileName, 60, false, false, false)
        {
        }
        
        public DailyLog(string inPath, string inLogFileName, int inDaysToKeepLog)
            : this(inPath, inLogFileName, inDaysToKeepLog, false, false, false)
        {
        }

        public DailyLog(string inPath, string inLogFileName, bool inAllowTempFolder)
            : this(inPath, inLogFileName, 60, inAllowTempFolder, false, false)
        {
            
        }

        public DailyLog(string inPath, string inLogFileName, int inDaysToKeepLog, bool inAllowTempFolder)
            : this(inPath, inLogFileName, inDaysToKeepLog, inAllowTempFolder, false, false)
        {
        }
        
        public DailyLog(string inPath, string inLogFileName, bool inAllowTempFolder, bool inThrowExceptionsIfError)
            : this(inPath, inLogFileName, 60, inAllowTempFolder, inThrowExceptionsIfError, false)
        {
        }

        /// <summary>
        /// Folder and file name must be non-empty. An inDaysToKeepLog of 0 or less throws
        /// ArgumentException.
        /// </summary>
        public DailyLog(string inPath, string inLogFileName, int inDaysToKeepLog, bool inAllowTempFolder, bool inThrowExceptionsIfError, bool inIsWeb) : base(inThrowExceptionsIfError)
        {
            if (string.IsNullOrEmpty(inPath))
            {
                throw new ArgumentNullException("Initialization failed.", new Exception("Invalid log file directory."));
            }

            if (string.IsNullOrEmpty(inLogFileName))
            {
                throw new ArgumentNullException("Initialization failed.", new Exception("Invalid log file name."));
            }

            if (inDaysToKeepLog <= 0)
            {
                throw new ArgumentException("Initialization failed.", new Exception("DaysToKeepLog must be higher than zero."));
            }
            
            LogContext = LogContext.Settings;
            DaysToKeepDailyLogFiles = inDaysToKeepLog;
            AllowTempFolder = inAllowTempFolder;
            IsWeb = inIsWeb;
            InitializeLog(inPath, inLogFileName);
        }

        protected override string GetAbsolutePath()
        {
            return Path.Combine(LogFilePath, LogFileName);
        }

        protected override void SetCurrentFilePath(string inLogFilePath)
        {
            // Path that ends with the current day
            CurrentPath = GetCurrentFolderName(inLogFilePath);

            //Construct Full Filename
            CurrentFullFileName = Path.Combine(CurrentPath, LogFileName);
        }

        /// <summary>
        /// Both folder names come from DateTime.Now at the moment of the call, formatted with
        /// kMonthDirFmt and kDayDirFmt.
        /// </summary>
        protected string GetCurrentFolderName(string inLogFilePath)
        {
            return Path.Combine(Path.Combine(inLogFilePath, DateTime.Now.ToString(kMonthDirFmt)), DateTime.Now.ToString(kDayDirFmt));
        }

        protected override void WrapLogFileIfRequired(DateTime inCurrentDateTimeToUse)
        {
            // All three parts are compared, so day 5 of one month and day 5 of the next still
            // count as a change. CleanUpOldFiles runs before CreateNewFile.
            if (inCurrentDateTimeToUse.Day != LastDateTimeWrite.Day ||
               inCurrentDateTimeToUse.Month != LastDateTimeWrite.Month ||
               inCurrentDateTimeToUse.Year != LastDateTimeWrite.Year)
            {
                CleanUpOldFiles();
                CreateNewFile(kNewFileReason);
            }
        }
    }
}
