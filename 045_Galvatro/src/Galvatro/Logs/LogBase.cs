/*
 * Writes timestamped log lines to a text file, and each entry passes through a level filter, a
 * formatter and one locked write path. The public Log* methods build a LogData record on the
 * caller's thread and check it against IsEnable and the LogContext threshold. They then either
 * write it at once or hand it to a new background thread, and both routes end in
 * LogMessageInternal. That method serializes writers with a named system mutex on the desktop or a
 * private lock in web mode, opens the file in append mode for each entry, formats the entry into a
 * shared buffer and closes the file again. InitializeLog must run before any write because it sets
 * the paths, the mutex and the last write time, and derived classes supply the file layout through
 * SetCurrentFilePath, WrapLogFileIfRequired and RepairFile, which do nothing here.
 */
using System;
using System.Diagnostics;
using System.Text;
using System.IO;
using System.Threading;
using System.Reflection;
using System.Globalization;
using Galvatro.Utils;
namespace Galvatro.Logs
{
    /// <summary>
    /// The base hooks are empty, so in desktop mode a derived class must set CurrentPath and
    /// CurrentFullFileName in SetCurrentFilePath before writes can find a file.
    /// </summary>
    public abstract class LogBase
    {
        /// <summary>
        /// Offered as a default for derived classes; nothing in this class copies it into
        /// DaysToKeepDailyLogFiles.
        /// </summary>
        public const int kDefaultDaysToKeepLogs = 60;
        public const string kDefaultExtension = ".log";
        /// <summary>
        /// A value derived classes may assign to LogContext; the LogContext property itself is not
        /// initialized in this class.
        /// </summary>
        public const LogContext kDefaultLogContext = LogContext.Settings;

        /// <summary>
        /// Milliseconds LogMessageInternal waits for the named mutex before it gives up on an
        /// entry.
        /// </summary>
        protected const int kWaitTimeOut = 2000;
        /// <summary>
        /// These formats give the six- and eight-character folder names that CleanUpOldFiles parses
        /// back into dates.
        /// </summary>
        protected const string kMonthDirFmt = "yyyyMM";
        protected const string kDayDirFmt = "yyyyMMdd";
        /// <summary>
        /// Name given to every background thread started by the Log* methods.
        /// </summary>
        private const string kThreadName = "LogThread";

        /// <summary>
        /// Holds one entry together with details captured when the record is built, so a write on a
        /// background thread still reports the caller's thread and the moment of the call.
        /// </summary>
        private class LogData
        {
            /// <summary>
            /// Sentinel meaning no stack trace is appended; any other value, including 0, adds one.
            /// </summary>
            public const int kNoStack = -1;

            public int StackTraceLevelsToInclude
            {
                get { return _StackTraceLevelsToInclude; }
                set { _StackTraceLevelsToInclude = value; }
            }

            public int ErrorCode { get; set; }
            public string ThreadName { get; set; }
            public int ThreadId { get; set; }
            public string Class { get; set; }
            public string Method { get; set; }
            public string Message { get; set; }
            public DateTime LogDateTime
            {
                get { return _LogDateTime; }
            }
            public LogContext Context { get; set; }

            private int _StackTraceLevelsToInclude = kNoStack;
            /// <summary>
            /// Fixed when the record is built, not when it is written; EndUserLog output and
            /// WrapLogFileIfRequired use this value.
            /// </summary>
            private DateTime _LogDateTime = DateTime.Now;

            public LogData()
            {
                // Runs on the thread that calls a Log method, because the record is built before
                // any background thread starts, so the log shows the caller's thread rather than
                // LogThread.
                this.ThreadName = System.Threading.Thread.CurrentThread.Name;
                this.ThreadId = Thread.CurrentThread.ManagedThreadId;
            }

            /// <summary>
            /// An error code takes precedence over class and method: ErrorCode 42 with Message "x"
            /// gives "42:x" even when Class and Method are set, while Class "A", Method "B" and
            /// code 0 give "A:B:x". An empty or null message adds nothing, but a requested stack
            /// trace is still appended on its own line.
            /// </summary>
            public string GetFullMessage()
            {
                StringBuilder lvMsg = new StringBuilder();
                if (!string.IsNullOrEmpty(this.Message))
                {
                    if (this.ErrorCode != 0)
                        lvMsg.AppendFormat("{0}:{1}", this.ErrorCode.ToString(), this.Message);
                    else if (!string.IsNullOrEmpty(this.Class) && !string.IsNullOrEmpty(this.Method))
                        lvMsg.AppendFormat("{0}:{1}:{2}", this.Class, this.Method, this.Message);
                    else
                        lvMsg.Append(this.Message);
                }

                if (this.StackTraceLevelsToInclude != LogData.kNoStack)
                    lvMsg.Append(Environment.NewLine + GetStackTrace(this.StackTraceLevelsToInclude));
                return lvMsg.ToString();
            }

            /// <summary>
            /// Collects frames from index 2 onward, which leaves out GetStackTrace itself and
            /// GetFullMessage. With inLevelsRequired 0, or any value the counter never reaches such
            /// as a negative one, every remaining frame is listed. Otherwise the loop stops after
            /// frame inLevelsRequired + 2, so 3 gives frames 2 to 5, four in all.
            /// </summary>
            private string GetStackTrace(int inLevelsRequired)
            {
                string lvStackDetails = "******************* STACK TRACE BEGIN ***********************";
                // Passing true asks for file information; without symbol files, GetFileLineNumber
                // reports 0.
                StackTrace lvStackTrace = new StackTrace(true);
                for (int lvStackFrameCounter = 2; lvStackFrameCounter < lvStackTrace.FrameCount; lvStackFrameCounter++)
                {
                    StackFrame lvStackFrame = lvStackTrace.GetFrame(lvStackFrameCounter);
                    // A frame with no method gives an empty name through the null-conditional call
                    // instead of an exception.
                    lvStackDetails = lvStackDetails + Environment.NewLine + "Method: " + lvStackFrame.GetMethod()?.ToString() + Environment.NewLine + " At Line Number: " + lvStackFrame.GetFileLineNumber().ToString();
                    if ((inLevelsRequired != 0) && (lvStackFrameCounter == inLevelsRequired + 2))
                        break;
                }
                lvStackDetails = lvStackDetails + Environment.NewLine + "******************* STACK TRACE END ***********************";
                return lvStackDetails;
            }
        }

        private bool _LogProcess = false;
        private bool _AllowTempFolder = false;
        private bool _IsWeb = false;
        private bool _IsEnable = true;
        private bool _LogThread = true;

        /// <summary>
        /// Writer for the current entry. LogMessageInternal replaces it on each write and sets it
        /// to null afterwards, while CreateNewFile leaves its writer here after returning.
        /// </summary>
        private StreamWriter _LogFile = null;
        /// <summary>
        /// Reused for every entry and cleared before each one; it is only touched while the mutex
        /// or the web lock is held.
        /// </summary>
        private StringBuilder _Msg = new StringBuilder();
        /// <summary>
        /// Each flag allows one RepairFile call for its kind of failure over the life of the
        /// instance. Neither flag is ever reset, so later failures of that kind rethrow.
        /// </summary>
        private bool _WrapErrorRecoveryAttemptedOnce = false;
        private bool _LogErrorRecoveryAttemptedOnce = false;
        /// <summary>
        /// A named system mutex, so instances in separate processes that use the same LogFileName
        /// take turns on the file.
        /// </summary>
        private Mutex _Mutex;
        /// <summary>
        /// Used in web mode instead of the mutex; it serializes writers only within this instance.
        /// </summary>
        private readonly object _WebLock = new object();

        /// <summary>
        /// By default, errors in the Log* methods are rethrown to the caller.
        /// </summary>
        public LogBase()
        {
            this.EndUserLog = false;
            this.ThrowExceptions = true;
        }

        public LogBase(bool inThrowExceptionsIfError)
        {
            this.EndUserLog = false;
            this.ThrowExceptions = inThrowExceptionsIfError;
        }

        /// <summary>
        /// When true, entries drop the context and thread tag and are written as "timestamp:
        /// message", using the time the entry was created.
        /// </summary>
        public bool EndUserLog { get; set; }

        /// <summary>
        /// Set from the file's last write time during initialization, then updated on each write
        /// just before the line is written.
        /// </summary>
        public DateTime LastDateTimeWrite { get; protected set; }

        /// <summary>
        /// Age limit in days for CleanUpOldFiles. Only derived classes can set it, and at 0 every
        /// folder with a date-shaped name qualifies for deletion.
        /// </summary>
        public int DaysToKeepDailyLogFiles { get; protected set; }

        public bool IsEnable
        {
            get { return _IsEnable; }
            set { _IsEnable = value; }
        }

        /// <summary>
        /// When false, failures in the Log* methods go to the Windows event log through EventLogger
        /// and are not passed to the caller.
        /// </summary>
        public bool ThrowExceptions { get; set; }

        public bool ExtendedPrecision { get; set; }

        /// <summary>
        /// Adds a thread tag, either the thread's name or its zero-padded id, to the bracket on
        /// each entry.
        /// </summary>
        public bool LogThread
        {
            get { return _LogThread; }
            set { _LogThread = value; }
        }

        /// <summary>
        /// Adds the process id to the bracket on each entry.
        /// </summary>
        public bool LogProcess
        {
            get { return _LogProcess; }
            set { _LogProcess = value; }
        }

        protected bool AllowTempFolder
        {
            get { return _AllowTempFolder; }
            set { _AllowTempFolder = value; }
        }

        /// <summary>
        /// Upper bound used by CanLog: an entry whose context value is greater than this is
        /// dropped.
        /// </summary>
        public LogContext LogContext { get; set; }

        /// <summary>
        /// Web mode skips the mutex and the data-folder checks, and it retries opening the file. It
        /// also sends every Log* call that checks IsThreadedLoggingRequired to a background thread.
        /// </summary>
        public bool IsWeb
        {
            get { return _IsWeb; }
            set { _IsWeb = value; }
        }

        protected StreamWriter LogFile
        {
            get { return _LogFile; }
            set { _LogFile = value; }
        }

        protected string LogFileName { get; set; }
        protected string LogFilePath { get; set; }
        protected string CurrentPath { get; set; }
        protected string CurrentFullFileName { get; set; }

        public bool LogAsynchronously { get; set; }

        /// <summary>
        /// True in web mode even when LogAsynchronously is false.
        /// </summary>
        private bool IsThreadedLoggingRequired
        {
            get
            {
                return this.LogAsynchronously || this.IsWeb;
            }
        }

        /// <summary>
        /// Closes and disposes the current writer, ignoring errors from either step, then drops the
        /// reference to the mutex. Any other error is rethrown only when ThrowExceptions is set.
        /// </summary>
        public void Terminate()
        {
            try
            {
                if (this._LogFile != null)
                {
                    try
                    {
                        this._LogFile.Close();
                    }
                    catch
                    { }
                    try
                    {
                        this._LogFile.Dispose();
                    }
                    catch
                    {
                        this._LogFile = null;
                    }
                }
                if (_Mutex != null)
                {
                    _Mutex = null;
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
            }
        }

        /// <summary>
        /// Must run before any write. An empty path or file name throws LogException, and a null
        /// one fails on Length. LogFileName is assigned before SetMutex runs because the mutex is
        /// named after it.
        /// </summary>
        protected void InitializeLog(string inPath, string inLogFileName)
        {
            if (inPath.Length == 0)
                throw new LogException("Log initialization failed.", new Exception("Circular Log Path must be assigned!"));
            if (inLogFileName.Length == 0)
                throw new LogException("Log initialization failed.", new Exception("Circular Log File Name must be assigned!"));

            // Normalizes to a trailing backslash, so "C:\Logs" and "C:\Logs\" both give
            // LogFilePath "C:\Logs\".
            if (inPath.EndsWith("\\"))
                LogFilePath = inPath;
            else
                LogFilePath = inPath + "\\";
            LogFileName = inLogFileName;
            if (!this.IsWeb)
            {
                this._Mutex = this.SetMutex();
                string lvGalvatroFolder = PathControl.GalvatroDataRootFolder();
                // A path inside the Galvatro data root is used only if that root exists. Otherwise
                // the log falls back to the temp folder when AllowTempFolder is set, or
                // initialization throws.
                if (inPath.IndexOf(lvGalvatroFolder, System.StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    if (Directory.Exists(lvGalvatroFolder))
                        SetCurrentFilePath(LogFilePath);
                    else
                    {
                        if (this.AllowTempFolder)
                        {
                            // The file name is placed in the temp folder before SetCurrentFilePath
                            // runs with that folder; an override may replace both values.
                            this.CurrentFullFileName = Path.Combine(Path.GetTempPath(), inLogFileName);
                            this.CurrentPath = Path.GetTempPath();
                            SetCurrentFilePath(this.CurrentPath);
                        }
                        else
                            throw new LogException("Log initialization failed.", new Exception("Folder is not in the common app data folder"));
                    }
                }
                else
                    SetCurrentFilePath(LogFilePath);
            }
            else
            {
                // Web mode sets the file location directly and takes no mutex, so it does not
                // depend on a SetCurrentFilePath override.
                this.CurrentFullFileName = Path.Combine(LogFilePath, inLogFileName);
                this.CurrentPath = LogFilePath;
                SetCurrentFilePath(this.CurrentPath);
            }
            // With no existing file, a fixed early date stands in, so the first real write is
            // later than the stored last write time.
            if (File.Exists(CurrentFullFileName))
                LastDateTimeWrite = File.GetLastWriteTime(CurrentFullFileName);
            else
                LastDateTimeWrite = new DateTime(1900, 1, 1);
        }

        private Mutex SetMutex()
        {
            // Created unowned; the mutex is taken and released for each entry in
            // LogMessageInternal.
            return new Mutex(false, this.LogFileName);
        }

        protected virtual string GetAbsolutePath()
        {
            return string.Empty;
        }

        /// <summary>
        /// Starts a fresh file: it disposes any open writer, asks SetCurrentFilePath for the
        /// location, creates the folder and the file if they are missing, then opens an appending
        /// writer and writes the reason and a version line. The writer stays in _LogFile after
        /// return. The first failure calls RepairFile with the exception text, and any later
        /// failure is rethrown.
        /// </summary>
        public void CreateNewFile(string inReason)
        {
            try
            {
                //dispose of the file just in case it's open, releasing the system resources.
                if (this._LogFile != null)
                    this._LogFile.Dispose();

                SetCurrentFilePath(this.LogFilePath);

                //if the directory isn't there, create it.
                if (!Directory.Exists(this.CurrentPath))
                    CreateNewFolders(this.CurrentPath);

                //create a new file with the specified path and name.
                FileStream fs = new FileStream(this.CurrentFullFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);

                if (fs != null)
                {
                    //close the stream
                    fs.Close();

                    // clean up
                    fs.Dispose();
                    fs = null;

                    // create the log file
                    this._LogFile = new StreamWriter(this.CurrentFullFileName, true, System.Text.Encoding.Default);

                    // write the reason for the file creation
                    this._LogFile.WriteLine(inReason);

                    // version info (add as needed)
                    Version lvVersionInfo = new Version(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
                    this._LogFile.WriteLine(string.Format("Version {0}.{1}.{2}.{3}", lvVersionInfo.Major, lvVersionInfo.Minor, lvVersionInfo.Build, lvVersionInfo.Revision));
                }
            }
            catch (Exception ex)
            {
                //if this is the first time you get here for this write, try to recover
                if (!this._WrapErrorRecoveryAttemptedOnce)
                {
                    this._WrapErrorRecoveryAttemptedOnce = true;
                    this.RepairFile(ex.ToString());
                }
                else
                    throw;
            }
        }

        /// <summary>
        /// Hook where derived classes set CurrentPath and CurrentFullFileName from the base log
        /// path; it does nothing here.
        /// </summary>
        protected virtual void SetCurrentFilePath(string inLogFilePath)
        { }

        /// <summary>
        /// Called before each line is written, with the entry's creation time; at that point
        /// LastDateTimeWrite still holds the previous write time.
        /// </summary>
        protected virtual void WrapLogFileIfRequired(DateTime inCurrentDateTimeToUse)
        {
           
        }

        /// <summary>
        /// Scans every folder below LogFilePath at any depth and deletes any folder whose name
        /// parses as a date at least DaysToKeepDailyLogFiles days from now. Other name lengths are
        /// ignored. A six- or eight-character name that is not numeric makes Convert throw, and the
        /// per-folder catch skips it.
        /// </summary>
        public void CleanUpOldFiles()
        {
            string[] files = System.IO.Directory.GetDirectories(this.LogFilePath, "*.*", System.IO.SearchOption.AllDirectories);
            foreach (string lvFile in files)
            {
                try
                {
                    #region Monthly Folder Names X:\Log\yyyyMM

                    // The folder list is taken once up front, so a child of a folder already
                    // deleted is still listed; this check skips it.
                    if (System.IO.Directory.Exists(lvFile))
                    {
                        DirectoryInfo lvFolderInfo = new DirectoryInfo(lvFile);
                        if (lvFolderInfo.Name.Length == 6)
                        {
                            // A month folder is dated the 28th, a day every month has; with a
                            // 60-day limit it is deleted about two months after that day.
                            DateTime lvFolderName = new DateTime(System.Convert.ToInt32(lvFolderInfo.Name.Substring(0, 4)), System.Convert.ToInt32(lvFolderInfo.Name.Substring(4, 2)), 28);
                            // Math.Abs counts future dates too, so a folder dated far enough ahead
                            // is also deleted.
                            if (Math.Abs(DateTime.Now.Subtract(lvFolderName).TotalDays) >= DaysToKeepDailyLogFiles)
                            {
                                lvFolderInfo.Delete(true);
                            }
                        }
                        else if (lvFolderInfo.Name.Length == 8)
                        {
                            #region Daily Folder Names X:\Log\yyyyMM\yyyyMMdd

                            DateTime lvFolderName = new DateTime(System.Convert.ToInt32(lvFolderInfo.Name.Substring(0, 4)), System.Convert.ToInt32(lvFolderInfo.Name.Substring(4, 2)), System.Convert.ToInt32(lvFolderInfo.Name.Substring(6, 2)));

                            if (Math.Abs(DateTime.Now.Subtract(lvFolderName).TotalDays) >= DaysToKeepDailyLogFiles)
                            {
                                lvFolderInfo.Delete(true);
                            }

                            #endregion
                        }

                    }

                    #endregion

                }
                catch
                { }
            }

        }

        private void CreateNewFolders(string inFolder)
        {
            if (!Directory.Exists(inFolder))
                Directory.CreateDirectory(inFolder);
        }

        /// <summary>
        /// Same as the other overload with the arguments swapped. It runs CanLog first, and the
        /// other overload checks it again. Both write synchronously whatever LogAsynchronously
        /// says, and write errors are not caught here.
        /// </summary>
        public void LogMessage(string inMessage, LogContext inLogContext)
        {
            if (CanLog(inLogContext))
                this.LogMessage(inLogContext, inMessage);
        }

        public void LogMessage(LogContext inLogContext, string inMessage)
        {
            // Enum.IsDefined rejects any value that is not exactly one named member, such as a
            // combination of flags. That case throws only when ThrowExceptions is set and is
            // otherwise ignored.
            if (Enum.IsDefined(typeof(LogContext), inLogContext))
            {
                if (CanLog(inLogContext))
                    LogMessageInternal(new LogData { Message = inMessage, Context = inLogContext });
            }
            else if (this.ThrowExceptions)
                throw new Exception("The inLogContext param contains more than one enum member.");
        }

        /// <summary>
        /// Thread entry point; ParameterizedThreadStart delivers the record as an object.
        /// </summary>
        private void LogMessageInternalAsync(object inLogData)
        {
            this.LogMessageInternal((LogData)inLogData);
        }

        /// <summary>
        /// The single write path. It takes the lock, creates the folder if needed and opens the
        /// file for append with shared read and write, so other processes can still open it. It
        /// formats the entry into _Msg, lets WrapLogFileIfRequired act, writes and flushes, then
        /// disposes the writer so the file is not held between entries.
        /// </summary>
        private void LogMessageInternal(LogData inLogData)
        {
            bool lvMutexLocked = false;
            bool lvWebLocked = false;
            try
            {
                // If the mutex is not obtained within kWaitTimeOut, the entry is dropped without
                // an error.
                if (!this.IsWeb)
                    lvMutexLocked = this._Mutex.WaitOne(kWaitTimeOut, false);
                else
                {
                    // Blocks with no timeout. The ref flag becomes true only once the lock is
                    // held, so the finally block exits only a lock that was entered.
                    Monitor.Enter(this._WebLock, ref lvWebLocked);
                    lvMutexLocked = lvWebLocked;
                }

                if (lvMutexLocked)
                {
                    //if the directory isnt there, create it.
                    if (!Directory.Exists(this.CurrentPath))
                        Directory.CreateDirectory(this.CurrentPath);

                    FileStream lvFileStream = null;
                    if (!this.IsWeb)
                    {
                        //open the file but allow other processes to view it/write to it
                        lvFileStream = new FileStream(this.CurrentFullFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                    }
                    else
                    {
                        // Web mode retries a failed open up to 10 times, 100 ms apart, about one
                        // second in all; if every attempt fails, the entry is dropped.
                        int lvRetryCount = 0;
                        do
                        {
                            try
                            {
                                lvFileStream = new FileStream(this.CurrentFullFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                            }
                            catch
                            {
                                Thread.Sleep(100);
                                lvRetryCount++;
                            }
                        } while (lvFileStream == null && lvRetryCount < 10);
                    }
                    // Null only after the web retries run out.
                    if (lvFileStream != null)
                    {
                        //setup write same as original code
                        this._LogFile = new StreamWriter(lvFileStream, Encoding.Default);
                        try
                        {
                            // Clears the shared builder. Concurrent background writers share this
                            // buffer; the mutex (desktop) or the lock (web) serializes them.
                            this._Msg.Remove(0, this._Msg.Length);

                            string lvLogTimestamp;
                            string lvLogContext;

                            if (EndUserLog == true)
                            {
                                lvLogContext = string.Empty;
                                lvLogTimestamp = inLogData.LogDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
                            }
                            else
                            {
                                // First letter of the context name; for example, Error gives "E".
                                lvLogContext = inLogData.Context.ToString().Substring(0, 1);
                                // Taken at write time, not at the entry's creation, so a
                                // background write can show a later time than EndUserLog mode
                                // would.
                                lvLogTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
                            }

                            string lvComponent;
                            if (this.LogThread)
                            {
                                // With thread logging on and process logging off, an unnamed
                                // thread with id 7 and context Error gives "[E-007]". With process
                                // logging also on, process 4120 gives "[E-4120-007]". A named
                                // thread shows its name in place of the id.
                                if (this.LogProcess)
                                {
                                    Process currentProcess = Process.GetCurrentProcess();
                                    if (!string.IsNullOrEmpty(inLogData.ThreadName))
                                        lvComponent = string.Format("[{0}-{1}-{2}]", lvLogContext, currentProcess.Id.ToString(), inLogData.ThreadName);
                                    else
                                        lvComponent = string.Format("[{0}-{1}-{2}]", lvLogContext, currentProcess.Id.ToString(), inLogData.ThreadId.ToString("D3"));
                                }
                                else if (!string.IsNullOrEmpty(inLogData.ThreadName))
                                    lvComponent = string.Format("[{0}-{1}]", lvLogContext, inLogData.ThreadName);
                                else
                                    lvComponent = string.Format("[{0}-{1}]", lvLogContext, inLogData.ThreadId.ToString("D3"));
                            }
                            else if (this.LogProcess)
                            {
                                // With process logging but no thread logging, the bracket holds
                                // only the context letter and the process id, for example
                                // "[E-4120]".
                                Process currentProcess = Process.GetCurrentProcess();
                                lvComponent = string.Format("[{0}-{1}]", lvLogContext, currentProcess.Id.ToString(), inLogData.ThreadName);
                            }
                            else
                                lvComponent = string.Format("[{0}]", lvLogContext);
                            if (EndUserLog == true)
                                this._Msg.AppendFormat("{0}: {1}", lvLogTimestamp, inLogData.GetFullMessage());
                            else
                                if (this.ExtendedPrecision)
                                    this._Msg.AppendFormat("{0} {1} {2}", lvLogTimestamp, lvComponent, inLogData.GetFullMessage());
                                else
                                    this._Msg.AppendFormat("{0} {1} {2}", lvLogTimestamp, lvComponent, inLogData.GetFullMessage());
                            try
                            {
                                if (this._LogFile != null)
                                    this.WrapLogFileIfRequired(inLogData.LogDateTime);
                                // Updated before the write, so it changes even when WriteLine then
                                // fails.
                                this.LastDateTimeWrite = inLogData.LogDateTime;
                                this._LogFile.WriteLine(this._Msg);
                                this._LogFile.Flush();
                            }
                            catch (Exception ex)
                            {
                                // Only the first write failure over the instance's life goes to
                                // RepairFile; every later one propagates to the Log* caller.
                                if (this._LogErrorRecoveryAttemptedOnce)
                                    throw;
                                else
                                {
                                    this._LogErrorRecoveryAttemptedOnce = true;
                                    this.RepairFile(ex.ToString());
                                }
                            }
                        }
                        finally
                        {
                            if (this._LogFile != null)
                            {
                                try
                                {
                                    // Disposing the writer also closes the lvFileStream underneath
                                    // it.
                                    this._LogFile.Dispose();
                                }
                                catch
                                { }
                            }
                            this._LogFile = null;
                            lvFileStream = null;
                        }
                    }
                }
            }
            finally
            {
                // Released only if it was acquired; web mode has no mutex and releases its lock.
                if (lvWebLocked)
                    Monitor.Exit(this._WebLock);
                else if (lvMutexLocked && !this.IsWeb)
                    this._Mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Hook called once per failure kind with the exception text. It does nothing here, so that
        /// first failure produces no other effect.
        /// </summary>
        protected virtual void RepairFile(string inReason)
        { }

        private bool CanLog(LogContext lvLogContext)
        {
            bool lvAllowLogging = false;

            // An entry passes only when logging is enabled and its context value is no greater
            // than the configured LogContext; with IsEnable false, nothing is written.
            if (this.IsEnable && lvLogContext <= this.LogContext)
                lvAllowLogging = true;

            return lvAllowLogging;
        }

        /// <summary>
        /// This shows the pattern the Log* methods share. The record is built on the caller's
        /// thread and is either written at once or passed to a new named thread for each call, and
        /// separate threads may write in any order. The catch covers only the filter, a synchronous
        /// write and the thread start, not exceptions inside a background write.
        /// </summary>
        public void LogInformation(string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Information;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart logHandlerThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread logHandlerThread = new Thread(logHandlerThreadStart);
                        logHandlerThread.Name = kThreadName;
                        logHandlerThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                // With ThrowExceptions false, the failure is recorded in the Windows event log and
                // the call returns normally.
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        /// <summary>
        /// The level count follows GetStackTrace: 0 lists every frame, and LogData.kNoStack (-1)
        /// adds no trace.
        /// </summary>
        public void LogInformationWithStackTrace(string inMessage, int inStackTraceLevelsToInclude)
        {
            try
            {
                LogContext lvLogContext = LogContext.Information;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        /// <summary>
        /// Class and Method appear in the text only when both are non-empty and no error code is
        /// set.
        /// </summary>
        public void LogInformation(string inClass, string inMethod, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Information;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogInformation(int inErrorCode, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Information;
                if (CanLog(lvLogContext))
                {
                    // Checks LogAsynchronously alone, so in web mode this overload still writes on
                    // the caller's thread.
                    if (!this.LogAsynchronously)
                        LogMessageInternal(new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogWarning(string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Warning;
                if (CanLog(lvLogContext))
                {
                    // Also checks only LogAsynchronously, so in web mode this overload writes on
                    // the caller's thread.
                    if (!this.LogAsynchronously)
                        LogMessageInternal(new LogData { Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogWarningWithStackTrace(string inMessage, int inStackTraceLevelsToInclude)
        {
            try
            {
                LogContext lvLogContext = LogContext.Warning;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogWarning(string inClass, string inMethod, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Warning;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogWarning(int inErrorCode, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Warning;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        /// <summary>
        /// Logs the exception's full ToString, including its own stack trace; a null exception
        /// throws here, outside the other overload's try block.
        /// </summary>
        public void LogError(Exception inEx)
        {
            LogError(inEx.ToString());
        }

        public void LogError(string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Error;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogErrorWithStackTrace(string inMessage, int inStackTraceLevelsToInclude)
        {
            try
            {
                LogContext lvLogContext = LogContext.Error;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, StackTraceLevelsToInclude = inStackTraceLevelsToInclude, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogError(string inClass, string inMethod, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Error;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Class = inClass, Method = inMethod, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogError(int inErrorCode, string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Error;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { ErrorCode = inErrorCode, Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        /// <summary>
        /// Settings entries pass only when LogContext admits Settings, which is also the value of
        /// kDefaultLogContext.
        /// </summary>
        public void LogSettings(string inMessage)
        {
            try
            {
                LogContext lvLogContext = LogContext.Settings;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public void LogDebug(string inMessage)
        {
            try
            {
                // Same flow at the Debug context; whether the entry passes depends on where Debug
                // falls relative to LogContext.
                LogContext lvLogContext = LogContext.Debug;
                if (CanLog(lvLogContext))
                {
                    if (!this.IsThreadedLoggingRequired)
                        LogMessageInternal(new LogData { Message = inMessage, Context = lvLogContext });
                    else
                    {
                        LogData lvLogData = new LogData { Message = inMessage, Context = lvLogContext };
                        ParameterizedThreadStart lvParameterizedThreadStart = new ParameterizedThreadStart(this.LogMessageInternalAsync);
                        Thread lvThread = new Thread(lvParameterizedThreadStart);
                        lvThread.Name = kThreadName;
                        lvThread.Start(lvLogData);
                    }
                }
            }
            catch (Exception ex)
            {
                if (this.ThrowExceptions)
                    throw ex;
                EventLogger.LogApplication(ex);
            }
        }

        public bool lvMutexAcquired {get;set;}
    }
}
