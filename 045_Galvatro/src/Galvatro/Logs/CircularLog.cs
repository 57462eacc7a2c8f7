/*
 * Keeps one log file that is cut down once it reaches a maximum size, dropping its oldest text and
 * keeping the newest part. Constructors take a folder and a file name, or split a full name into
 * them, check the size limits, and hand over to InitializeLog. The LogBase overrides here keep the
 * file in the given folder, move the current file aside under a timestamped name on repair, and
 * compact by size rather than by date.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Galvatro.Logs;
using System.Text;

namespace Galvatro.Logs
{
    public class CircularLog : LogBase
    {
        /// <summary>
        /// Sizes are in mebibytes: compaction starts at MaxFileSizeMB and removes the difference
        /// between the two.
        /// </summary>
        private int MaxFileSizeMB { get; set; }
        private int MinFileSizeMB { get; set; }

        /// <summary>
        /// The full-name overloads split the name with Path.GetDirectoryName and Path.GetFileName.
        /// A bare file name gives an empty folder, which the main constructor rejects.
        /// </summary>
        public CircularLog(string inFullFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), inMinimumSizeOfFile, inMaximumSizeOfFile, false, false)
        {
        }

        public CircularLog(string inFullFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile, bool inAllowTempFolder) : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), inMinimumSizeOfFile, inMaximumSizeOfFile, inAllowTempFolder, false)
        {
        }

        public CircularLog(string inFullFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile, bool inAllowTempFolder, bool inThrowExceptionsIfError)
            : this(Path.GetDirectoryName(inFullFileName), Path.GetFileName(inFullFileName), inMinimumSizeOfFile, inMaximumSizeOfFile, inAllowTempFolder, inThrowExceptionsIfError)
        {
        }

        public CircularLog(string inPath, string inLogFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile) : this(inPath, inLogFileName, inMinimumSizeOfFile, inMaximumSizeOfFile, false, false)
        {
        }

        public CircularLog(string inPath, string inLogFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile, bool inAllowTempFolder)
            : this(inPath, inLogFileName, inMinimumSizeOfFile, inMaximumSizeOfFile, inAllowTempFolder, false)
        {
        }

        /// <summary>
        /// Both names must be non-empty and the minimum strictly below the maximum, such as 2 and
        /// 10; equal values such as 5 and 5 throw ArgumentException.
        /// </summary>
        public CircularLog(string inPath, string inLogFileName, int inMinimumSizeOfFile, int inMaximumSizeOfFile, bool inAllowTempFolder, bool inThrowExceptionsIfError) : base(inThrowExceptionsIfError)
        {
            if (string.IsNullOrEmpty(inPath))
            {
                throw new ArgumentNullException("Initialization failed.", new Exception("Invalid log file directory."));
            }

            if (string.IsNullOrEmpty(inLogFileName))
            {
                throw new ArgumentNullException("Initialization failed.", new Exception("Invalid log file name."));
            }

            if (inMinimumSizeOfFile >= inMaximumSizeOfFile)
            {
                throw new ArgumentException("Initialization failed.", new Exception("The minimum size of file must be smaller than maximmum size of file."));
            }

            MaxFileSizeMB = inMaximumSizeOfFile;
            MinFileSizeMB = inMinimumSizeOfFile;
            LogContext = LogContext.Settings;
            AllowTempFolder = inAllowTempFolder;

            CurrentFullFileName = Path.Combine(inPath, inLogFileName);
            CurrentPath = inPath;

            InitializeLog(inPath, inLogFileName);
        }

        protected override string GetAbsolutePath()
        {
            return Path.Combine(LogFilePath, LogFileName);
        }

        /// <summary>
        /// Unlike DailyLog, no date subfolder is added, so every write goes to the same file in the
        /// given folder.
        /// </summary>
        protected override void SetCurrentFilePath(string inLogFilePath)
        {
            CurrentPath = inLogFilePath;

            //Construct Full Filename
            CurrentFullFileName = Path.Combine(CurrentPath, LogFileName);
        }

        /// <summary>
        /// Closes the writer, ignoring close failures, and renames the current file to
        /// LogFilePath\&lt;timestamp&gt;_&lt;LogFileName&gt;. It then starts a new file whose first
        /// line is inReason. Nothing happens while no writer is open.
        /// </summary>
        protected override void RepairFile(string inReason)
        {
            StringBuilder badLogFile = new StringBuilder();

            badLogFile.AppendFormat("{0}\\{1}_{2}", LogFilePath, DateTime.Now.ToString("yyyyMMddHHmmsss"), LogFileName);

            if (LogFile != null)
            {
                try
                {
                    LogFile.Close();
                }
                catch (Exception)
                {
                }
                File.Move(CurrentFullFileName, badLogFile.ToString());
                LogFile = new StreamWriter(CurrentFullFileName, true);
                LogFile.WriteLine(inReason);
                LogFile.Flush();
            }
        }

        /// <summary>
        /// Wraps the log file if is required.
        /// </summary>
        protected override void WrapLogFileIfRequired(DateTime inCurrentDateTimeToUse)
        {
            // A MaxFileSizeMB of 10 triggers compaction at 10 * 1024 * 1024 = 10485760 bytes. The
            // product is int arithmetic, so limits above 2047 overflow. The time argument is not
            // used here.
            if (LogFile.BaseStream.Length >= MaxFileSizeMB * 1024 * 1024)
            {
                CompactLogFile();
            }
        }

        /// <summary>
        /// Closes the writer, keeps only the tail of the file's text, writes it back, and reopens a
        /// writer that appends with Encoding.Default.
        /// </summary>
        private void CompactLogFile()
        {
            try
            {
                LogFile.Dispose();
            }
            catch
            {
                LogFile = null;
            }

            string srcFileStream = File.ReadAllText(CurrentFullFileName);

            // Byte sizes are applied as character counts; with max 10 and min 2 up to the first 8 * 1024
            // * 1024 characters are removed.
            int charactersToRemove = (MaxFileSizeMB - MinFileSizeMB) * 1024 * 1024;
            // Text shorter than the cut is emptied entirely. The cut counts characters, so the
            // kept text can begin in the middle of a line.
            string CutFileStream = srcFileStream.Remove(0, Math.Min(charactersToRemove, srcFileStream.Length));

            File.WriteAllText(CurrentFullFileName, CutFileStream);

            FileStream fileStream = new FileStream(CurrentFullFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);

            if (fileStream != null)
            {
                fileStream.Close();
                fileStream.Dispose();
                fileStream = null;
                LogFile = new StreamWriter(CurrentFullFileName, true, System.Text.Encoding.Default);
            }

        }
    }
}
