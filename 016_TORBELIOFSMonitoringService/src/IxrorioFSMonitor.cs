/*
 * Reads file-system activity records from a kernel driver registered with the service control
 * manager as PCSMON and raises filtered events for them through a single shared LogReader. Start
 * makes sure the service is running, opens the device, then pushes the driver its reset, SID,
 * filter and drive-mask settings before the start request. After that a one-second timer drains
 * the driver's buffer, splits it into fixed headers followed by text, pairs records with the same
 * sequence number and passes them through include/exclude and log-type checks. FileSystemWatcher
 * instances remember deleted paths so that a later close request on the same path can be reported
 * as DELETED. Most setters save to Settings and resend their value to the driver only once a
 * device handle is open.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Timers;
using Pcsmon;
using TORBELIO.FSMonitoring.Service.Common;
using TORBELIO.FSMonitoring.Service.LogWriter;

namespace TORBELIO.FSMonitoring.Service
{
    /// <summary>
    /// Managed layout of the service status that QueryServiceStatus receives from the service
    /// manager; only dwCurrentState is read here.
    /// </summary>
    public struct SERVICE_STATUS_PROCESS
    {
        public uint dwServiceType;
        public uint dwCurrentState;
        public uint dwControlsAccepted;
        public uint dwWin32ExitCode;
        public uint dwServiceSpecificExitCode;
        public uint dwCheckPoint;
        public uint dwWaitHint;
        public uint dwProcessId;
        public uint dwServiceFlags;

        /// <summary>
        /// Nine uint fields laid out sequentially, so this is 9 × 4 = 36 bytes.
        /// </summary>
        public static readonly int SizeOf = Marshal.SizeOf(typeof(SERVICE_STATUS_PROCESS));
    }

    /// <summary>
    /// Pack = 1 with uint(4) + long(8) + long(8) + int(4) gives a 24-byte header, which must equal
    /// HEADER_SIZE because EntryToString skips HEADER_SIZE bytes to reach the record text. Being a
    /// class, each RawDeserialize call returns a new object, or null when too few bytes remain.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class ENTRY
    {
        public uint seq;
        public long perftime;
        public long datetime;
        public int len;

        //Data follows the entry..
    }

    /// <summary>
    /// Singleton wrapper around the driver: the constructor is protected and callers go through
    /// GetInstance, so the drive table, filters, watchers and timer all exist once per process.
    /// </summary>
    public class LogReader : IDisposable
    {
        /// <summary>
        /// Guards only the creation step in GetInstance; other members take no lock except the
        /// _deleted dictionary.
        /// </summary>
        private static readonly object _syncLock = new object();

        #region Declarations

        private const string SYS_NAME = "PCSMON";
        /// <summary>
        /// Size of one ENTRY header in bytes; each record in the driver buffer is this header
        /// followed by len bytes of text.
        /// </summary>
        private const int HEADER_SIZE = 24;

        private const int DEVICE_ADDRESS = 0x8300;

        private readonly SCM _serviceManager;
        private IntPtr _hDevice;
        /// <summary>
        /// Capacity of the unmanaged read buffer, set once in the constructor to the marshalled
        /// size of STATS; every read request asks for at most this many bytes.
        /// </summary>
        private readonly int _nOutBufferSize;
        /// <summary>
        /// Unmanaged buffer the driver fills on each read; allocated in the constructor and freed
        /// in Dispose, and reused by every timer tick.
        /// </summary>
        private IntPtr _ptrOutBuff;
        /// <summary>
        /// Fires every 1000 ms once DoRun subscribes DoReadLog; DoReadLog turns it off while it
        /// works and turns it back on in its finally block.
        /// </summary>
        private readonly System.Timers.Timer _timer;
        private string _includeFilter;
        private string _excludeFilter;
        private string _executionPath;
        /// <summary>
        /// Set by Stop so that a DoReadLog call already in progress does not turn the timer back on
        /// when it finishes.
        /// </summary>
        private bool _userStopLog;
        private bool _isRunning;
        private bool _includeSid;

        /// <summary>
        /// Bit mask of every logical drive found at construction, with bit 0 for A, bit 1 for B and
        /// so on.
        /// </summary>
        private long _maxDriveMask;
        /// <summary>
        /// Mask of drives the driver is told to watch; it starts as _maxDriveMask minus unsupported
        /// drive types and changes through HookDrive, UnhookDrive and CurrentDriveMask.
        /// </summary>
        private long _currDriveMask;
        private LogType _logType;
        /// <summary>
        /// Maps a drive letter to its bit index, for example 'C' to 2; only drives kept by
        /// CurentDriveSet stay in it, and SetDeleteWatcher and ClearDeletesWatchers walk it.
        /// </summary>
        private readonly Dictionary<char, long> _dictDrives;

        #endregion

        #region Logged event

        public event Log Loged;
        /// <summary>
        /// Final gate before the public event. Nothing is raised when there are no subscribers,
        /// when the include filter is empty, or when the event comes from this process's own PID;
        /// any exception thrown by the filter checks or by a handler is swallowed, so one bad
        /// record never stops the read loop.
        /// </summary>
        private void OnLog(object sender, LogReaderArgument e)
        {
            if (this.Loged != null)
            {
                string path = e.Record.Path;

                if (string.IsNullOrEmpty(_includeFilter) || _thisPid == e.Record.ProcessID)
                    return;

                try
                {
                    bool includeResult = this.IsIncluded(path, true);
                    bool excludeResult = this.IsIncluded(path, false);
                    // An event passes when the include list matches and the exclude list does not.
                    if (includeResult && !excludeResult)
                    {
                        // With LogType.All every record that passes the filters is forwarded
                        // unchanged and the delete tracking below is skipped.
                        if (_logType == LogType.All)
                            this.Loged(sender, e);
                        else
                        {
                            // Read and write flags are tested separately, so a type holding both
                            // forwards a record whose RequestID equals either READ or WRITE.
                            if ((_logType & LogType.Read) == LogType.Read && e.Record.RequestID.Equals(READ))
                            {
                                this.Loged(sender, e);
                            }
                            if ((_logType & LogType.Write) == LogType.Write && e.Record.RequestID.Equals(WRITE))
                            {
                                this.Loged(sender, e);
                            }
                            //Log delete
                            if (e.Record.RequestID.Contains(IRP_MJ_CLOSE) && (_logType & LogType.Delete) == LogType.Delete)
                            {
                                // A close request alone does not mean a delete; LogDeleted raises
                                // an event only if a delete watcher has already recorded this
                                // path.
                                this.LogDeleted(e.Record);
                            }
                        }
                    }
                }
                catch (Exception) { }
            }
        }

        /// <summary>
        /// Turns a close record into a DELETED event when its path is in _deleted, then removes the
        /// path so a delete is reported once. It calls Loged directly and relies on OnLog having
        /// checked for subscribers. The record's RequestID is overwritten in place.
        /// </summary>
        private void LogDeleted(LogRecord record)
        {
            lock (_deleted)
            if (_deleted.ContainsKey(record.Path))
            {
                // This changes the same LogRecord object that was passed in, so the argument
                // raised next carries DELETED rather than the close request ID.
                record.RequestID = DELETED;
                this.Loged(null, new LogReaderArgument(record));
                _deleted.Remove(record.Path);
            }
        }

        /// <summary>
        /// Selects the list to test: true checks _inclFilters and false checks _exclFilters. Both
        /// arrays are built only by the IncludeFilter and ExcludeFilter setters.
        /// </summary>
        private bool IsIncluded(string path, bool includeFilter)
        {
            if (!includeFilter)
                return CompareFilter(_exclFilters, path);
            return CompareFilter(_inclFilters, path);
        }

        /// <summary>
        /// Returns true at the first filter that matches. A filter with an extension, such as
        /// C:\Logs\*.txt, matches only when the directory part occurs in the path and the path's
        /// own directory equals it exactly and the extension matches, so C:\Logs\a.txt matches but
        /// C:\Logs\sub\a.txt does not. A filter without an extension is a case-insensitive
        /// substring test after trailing '*' are trimmed, so C:\Data\* matches c:\data\x\y.bin.
        /// </summary>
        private static bool CompareFilter(IEnumerable<string> filters, string path)
        {
            bool result = false;
            foreach (string filter in filters)
            {
                // Path.GetExtension returns an empty string for filters such as "C:\Data\*", which
                // then skip the extension branch and reach the substring test.
                string extension = Path.GetExtension(filter);
                if (extension != string.Empty)
                {
                    // A quick test that the filter's directory appears anywhere in the path; a
                    // directory-less filter such as "*.txt" gives an empty directory, which
                    // IndexOf finds at 0.
                    int compare = path.IndexOf(Path.GetDirectoryName(filter), StringComparison.OrdinalIgnoreCase);
                    if (compare < 0) continue;

                    string directory = Path.GetDirectoryName(filter);
                    // With no directory part only the extensions are compared, and CompareOrdinal
                    // is case-sensitive; with a directory, the path's directory must equal it
                    // exactly, not merely begin with it.
                    if (string.IsNullOrEmpty(directory))
                        compare = string.CompareOrdinal(Path.GetExtension(path), extension);
                    else
                        compare = string.CompareOrdinal(Path.GetDirectoryName(path), directory);

                    // ".*" accepts any extension, so only the directory result decides; otherwise
                    // the case-insensitive extension comparison is added to it and the sum must be
                    // 0.
                    if (!extension.Equals(_wildCardExt))
                        compare += string.Compare(Path.GetExtension(path), extension, StringComparison.OrdinalIgnoreCase);

                    // An extension filter that fails moves to the next filter and never falls
                    // through to the substring test below.
                    if (compare != 0) continue;

                    result = true;
                    break;
                }

                // Only filters without an extension reach this point; trimming "*" turns a
                // trailing wildcard into a plain prefix, and IndexOf matches it anywhere in the
                // path.
                int index = path.IndexOf(filter.TrimEnd(new[] { '*' }), StringComparison.OrdinalIgnoreCase);
                if (index >= 0)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Read once at construction; OnLog uses it to drop records for this process's own file
        /// activity.
        /// </summary>
        private readonly int _thisPid = Process.GetCurrentProcess().Id;

        #endregion

        // No kernel32 on this machine: the drives come from the stand-in (stubs/Pcsmon).
        private static uint GetLogicalDrives() { return Kernel32.GetLogicalDrives(); }

        /// <summary>
        /// Casts the native drive-type code straight to DriveType; CurentDriveSet throws for any
        /// value the switch does not list.
        /// </summary>
        public static DriveType GetDriveType(string lpRootPathName) { return (DriveType)Kernel32.GetDriveType(lpRootPathName); }

        /// <summary>
        /// All drives
        /// </summary>
        public Dictionary<char, long> AllDrives
        {
            // Reads through the static _instance rather than this, which gives the same dictionary
            // because the constructor is reachable only through GetInstance.
            get { return _instance._dictDrives; }
        }

        /// <summary>
        /// Is the driver running?
        /// </summary>
        public bool IsRunning
        {
            get { return _isRunning; }
        }

        /// <summary>
        /// Default logical device mask 
        /// </summary>
        private void CurentDriveSet()
        {
            // Bit n set means drive letter 'A' + n exists; for example a mask of 12 (binary 1100)
            // yields C (index 2) and D (index 3).
            _maxDriveMask = GetLogicalDrives();
            // Tests 33 bit positions; only indices that have a set bit add an entry.
            for (int index = 0; index <= 32; index++)
            {
                if ((_maxDriveMask & (long)Math.Pow(2, index)) == (long)Math.Pow(2, index))
                {
                    // 65 is 'A', so index 2 becomes 'C', stored with value 2 as its bit index.
                    _dictDrives.Add(Convert.ToChar(65 + index), index);
                }
            }
            _currDriveMask = _maxDriveMask;

            //Recalculate disk mask 
            var enumerator = _dictDrives.GetEnumerator();
            // Each removal below starts the loop again from the beginning with a new enumerator,
            // because a Dictionary enumerator cannot continue after the dictionary has changed;
            // drives already kept are checked again, which is harmless.
            while (enumerator.MoveNext())
            {
                var keyValuePair = enumerator.Current;
                int value = (int) keyValuePair.Value;
                DriveType driveType = GetDriveType(String.Format("{0}:\\", keyValuePair.Key));
                switch (driveType)
                {
                    case DriveType.DRIVE_UNKNOWN:
                        // Unknown, no-root, removable and CD-ROM drives are cleared from the mask
                        // and dropped from the table; fixed, remote and RAM disks stay.
                        _currDriveMask &= ~(1 << value);
                        _dictDrives.Remove(keyValuePair.Key);
                        enumerator = _dictDrives.GetEnumerator();
                        break;
                    case DriveType.DRIVE_NO_ROOT_DIR:
                        _currDriveMask &= ~(1 << value);
                        _dictDrives.Remove(keyValuePair.Key);
                        enumerator = _dictDrives.GetEnumerator();
                        break;
                    case DriveType.DRIVE_REMOVABLE:
                        _currDriveMask &= ~(1 << value);
                        _dictDrives.Remove(keyValuePair.Key);
                        enumerator = _dictDrives.GetEnumerator();
                        break;
                    case DriveType.DRIVE_FIXED:
                        break;
                    case DriveType.DRIVE_REMOTE:
                        break;
                    case DriveType.DRIVE_CDROM:
                        _currDriveMask &= ~(1 << value);
                        _dictDrives.Remove(keyValuePair.Key);
                        enumerator = _dictDrives.GetEnumerator();
                        break;
                    case DriveType.DRIVE_RAMDISK:
                        break;
                    // Any drive type outside this list throws; since this runs in the constructor,
                    // the exception propagates out of GetInstance.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
        }

        #region Start method

        /// <summary>
        /// Start driver
        /// </summary>
        /// <returns></returns>
        public bool Start()
        {
            // Returns true only when this call itself asked the service manager to start the
            // driver and that succeeded; when the driver was already running, DoRun runs but false
            // is returned.
            bool result = false;
            SERVICE_STATE state = QueryServiceStatus();
            switch (state)
            {
                case SERVICE_STATE.SERVICE_STOPPED:
                    // DoRun follows only if a fresh status query reports running; a driver still
                    // in start-pending stays untouched until a later Start call.
                    result = _serviceManager.StartDriver(SYS_NAME);
                    if(QueryServiceStatus() == SERVICE_STATE.SERVICE_RUNNING)
                        DoRun();
                    break;
                case SERVICE_STATE.SERVICE_RUNNING:
                    DoRun();
                    break;
                // Pending, paused and unknown states do nothing; SERVICE_NONE is also what
                // QueryServiceStatus returns when the query fails.
                case SERVICE_STATE.SERVICE_START_PENDING:
                case SERVICE_STATE.SERVICE_STOP_PENDING:
                case SERVICE_STATE.SERVICE_CONTINUE_PENDING:
                case SERVICE_STATE.SERVICE_PAUSE_PENDING:
                case SERVICE_STATE.SERVICE_PAUSED:
                case SERVICE_STATE.SERVICE_NONE:
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
            return result;
        }

        //Run if driver is start
        private void DoRun()
        {
            // The device is opened once and the handle is kept for the life of the reader; every
            // IOCTL helper below needs it, and Dispose closes it.
            if (_hDevice == IntPtr.Zero) _hDevice = _serviceManager.OpenDevice(SYS_NAME);
            //Reset 
            SendZeroStat();

            // The order matters: the statistics reset, SID mode, filter and drive mask are all
            // sent before StartFilter, and any failed request throws Win32Exception out of Start
            // before the timer is hooked up.
            _includeSid = Settings.Instance.IncludeSID;
            if (_includeSid) SetSID();
            SetFilter();
            SetDrive();
            StartFilter();

            _userStopLog = false;

            // Reading starts only after the driver has been set up; the handler is added on every
            // DoRun and Stop removes one subscription.
            _timer.Elapsed += DoReadLog;
            _timer.Enabled = true;
            _timer.Start();

            _isRunning = true;
        }

        #endregion

        #region Stop method

        /// <summary>
        /// Stop driver
        /// </summary>
        /// <returns></returns>
        public bool Stop()
        {
            // Stop only halts polling in this process; it sends nothing to the driver or to the
            // service manager.
            bool result = false;
            SERVICE_STATE state = QueryServiceStatus();
            switch (state)
            {
                case SERVICE_STATE.SERVICE_RUNNING:
                    _timer.Stop();
                    _timer.Enabled = false;
                    _timer.Elapsed -= DoReadLog;
                    // Set before the status check so that a DoReadLog tick still running sees it
                    // and leaves the timer off.
                    _userStopLog = true;

                    _isRunning = false;

                    // Because polling stopping does not change the service state, this is normally
                    // false unless the service stopped meanwhile.
                    result = QueryServiceStatus() == SERVICE_STATE.SERVICE_STOPPED;
                    break;
                case SERVICE_STATE.SERVICE_STOPPED:
                case SERVICE_STATE.SERVICE_START_PENDING:
                case SERVICE_STATE.SERVICE_STOP_PENDING:
                case SERVICE_STATE.SERVICE_CONTINUE_PENDING:
                case SERVICE_STATE.SERVICE_PAUSE_PENDING:
                case SERVICE_STATE.SERVICE_PAUSED:
                case SERVICE_STATE.SERVICE_NONE:
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
            return result;
        }

        #endregion

        #region Status property
        /// <summary>
        /// Service status
        /// </summary>
        public SERVICE_STATE Status
        {
            get
            {
                // Queries the service manager on every read, so the value is never cached.
                return QueryServiceStatus();
            }

        }
        #endregion

        #region Filter string
        /// <summary>
        /// Including filter string
        /// </summary>
        public string IncludeFilter
        {
            get { return _includeFilter; }
            set
            {
                _includeFilter = value;
                Settings.Instance.IncludeFilter = _includeFilter;
                // Empty segments are dropped, so "A;;B;" gives two filters. A null value throws on
                // Split after the field and Settings have already been updated.
                _inclFilters = _includeFilter.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        /// <summary>
        /// Excluding filter string
        /// </summary>
        public string ExcludeFilter
        {
            get { return _excludeFilter; }
            set
            {
                _excludeFilter = value;
                Settings.Instance.ExcludeFilter = _excludeFilter;
                // Same splitting rule as the include list; OnLog rejects a path that matches any
                // of these entries.
                _exclFilters = _excludeFilter.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        /// <summary>
        /// Path to execution file
        /// </summary>
        public string ExecutionPath
        {
            get { return _executionPath; }
            set
            {
                // Stored only here; SetFilter sends it to the driver in the exclude field on the
                // next filter push.
                _executionPath = value;
            }
        }
        #endregion

        #region Drive property

        /// <summary>
        /// Unhook drive
        /// </summary>
        /// <param name="driveLetter">Drive letter</param>
        public void UnhookDrive(int driveLetter)
        {
            // The argument is a bit index, not a character: 3 clears bit 8, which is drive D.
            _currDriveMask &= ~( 1 << driveLetter );
            Settings.Instance.CurrentDriveMask = _currDriveMask;
            // Passing false clears every delete watcher on every drive and creates none, not only
            // the watcher of the unhooked drive.
            SetDeleteWatcher(false);
            if(_hDevice != IntPtr.Zero) SetDrive();
        }

        /// <summary>
        /// Hook drive
        /// </summary>
        /// <param name="driveLetter">Drive letter</param>
        public void HookDrive(int driveLetter)
        {
            // For example driveLetter 2 sets bit value 4 (drive C); the mask is saved to Settings
            // before the driver is updated.
            _currDriveMask |= 1 << driveLetter;
            Settings.Instance.CurrentDriveMask = _currDriveMask;
            // With LogType.All deletes are never tracked, so watchers are rebuilt only for
            // narrower log types.
            if (_logType != LogType.All)
            {
                //deleted files log
                SetDeleteWatcher(true);
            }
            
            if (_hDevice != IntPtr.Zero) SetDrive();
        }

        /// <summary>
        /// The current drive mask
        /// </summary>
        public long CurrentDriveMask
        {
            get
            {
                // The getter reloads the mask from Settings and overwrites the field, so a value
                // set elsewhere takes effect on the next read.
                _currDriveMask = Settings.Instance.CurrentDriveMask;
                return _currDriveMask;
            }
            set
            {
                // Setting the mask rebuilds the delete watchers to match the new drives, saves the
                // value and resends it to the driver if the device is open.
                _currDriveMask = value;
                if (_logType != LogType.All)
                {
                    //deleted files log
                    SetDeleteWatcher(true);
                }
                Settings.Instance.CurrentDriveMask = _currDriveMask;
                if (_hDevice != IntPtr.Zero) SetDrive();
            }
        }

        #endregion

      

        #region Set the Delete watcher

        private void SetDeleteWatcher(bool create)
        {
            // All watchers are removed first, so afterwards exactly the drives that pass the
            // checks below have watchers.
            this.ClearDeletesWatchers();
            foreach (var keyValuePair in _dictDrives)
            {
                // The drive's bit is tested against the current mask; for C with value 2,
                // Math.Pow(2, 2) = 4 must be set in _currDriveMask.
                string driveLetter = (_currDriveMask & (long)Math.Pow(2, keyValuePair.Value)) == (long)Math.Pow(2, keyValuePair.Value)
                                         ? keyValuePair.Key.ToString()
                                         : String.Empty;

                // Watchers are created only when asked to, when Delete is part of _logType and the
                // drive's bit is set in _currDriveMask.
                if (create && !string.IsNullOrEmpty(driveLetter) && (this._logType & LogType.Delete) == LogType.Delete)
                {
                    if (!_deleteWatchers.ContainsKey(driveLetter))
                    {
                        // One watcher per drive root covers the whole volume through
                        // IncludeSubdirectories and reports only file and directory name changes,
                        // of which only Deleted is handled.
                        var watcher = new FileSystemWatcher(string.Format("{0}:\\", driveLetter));
                        watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName;
                        watcher.Deleted += _watcher_Deleted;
                        watcher.Filter = "*";
                        // 512 × 1024 = 524288 bytes of event buffer per watcher.
                        watcher.InternalBufferSize = 512 * 1024;
                        watcher.IncludeSubdirectories = true;
                        watcher.EnableRaisingEvents = true;
                        _deleteWatchers[driveLetter] = watcher;
                    }
                }
            }
        }

        private void _watcher_Deleted(object sender, FileSystemEventArgs e)
        {
            string path = e.FullPath;
            // Deletions go through the same include/exclude rule as driver events, so only
            // deletes that could be logged are remembered.
            bool includeResult = this.IsIncluded(path, true);
            bool excludeResult = this.IsIncluded(path, false);
            // The timer thread reads and removes entries while watcher threads add them.
            lock (_deleted)
            if (includeResult && !excludeResult)
            {
                // Pending deletions are capped: when a sixth path arrives while five are waiting,
                // all five are dropped first and only the new one is kept.
                if (this._deleted.Count == 5) this._deleted.Clear();
                if (!this._deleted.ContainsKey(path))
                {
                    this._deleted.Add(path, null);
                }
            }
        }

        private void ClearDeletesWatchers()
        {
            // Nothing to do when no watcher exists; otherwise watchers are found by walking the
            // drive table, so only watchers for letters still in _dictDrives are removed.
            if (_deleteWatchers.Count == 0) return;
            // Each watcher stops raising events and loses its handler before Dispose, so no
            // Deleted callback arrives for a watcher already taken out of the dictionary.
            foreach (var keyValuePair in _dictDrives)
            {
                string driveLetter = keyValuePair.Key.ToString();
                if (_deleteWatchers.ContainsKey(driveLetter))
                {
                    FileSystemWatcher watcher = _deleteWatchers[driveLetter];
                    watcher.EnableRaisingEvents = false;
                    watcher.Deleted -= _watcher_Deleted;
                    _deleteWatchers.Remove(driveLetter);
                    watcher.Dispose();
                    watcher = null;
                }
            }
        }

        /// <summary>
        /// Keyed by the drive letter as a string, for example "C", with at most one watcher per
        /// drive.
        /// </summary>
        private Dictionary<string, FileSystemWatcher> _deleteWatchers;
        /// <summary>
        /// Used as a set of deleted paths: the values are always null. Watcher threads add to it
        /// and the timer thread removes from it, so both sides lock on it.
        /// </summary>
        private readonly Dictionary<string, LogRecord> _deleted;

        #endregion

        /// <summary>
        /// Log deleted files
        /// </summary>
        public bool LogDelete
        {
            get { return _logDelete; }
            set
            {
                _logDelete = value;
                // The value is also handed to IxrorioTrace; this property does not save it to
                // Settings.
                IxrorioTrace.DeleteLogFiles = _logDelete;
            }
        }

        /// <summary>
        /// Log type
        /// </summary>
        public LogType LogType
        {
            get
            {
                // The getter reloads from Settings and overwrites the field, so OnLog and
                // DoReadLog then use the stored type.
                _logType = Settings.Instance.LogType;
                return _logType;
            }
            set
            {
                _logType = value;
                // Paths remembered under the old type are dropped so that they cannot produce
                // DELETED events under the new one.
                lock (_deleted) _deleted.Clear();
                // Watchers are created only when Delete is part of the type and the type is not
                // All; switching away from Delete does not remove existing watchers here.
                if(_logType != LogType.All && (_logType & LogType.Delete) == LogType.Delete) SetDeleteWatcher(true);
                Settings.Instance.LogType = _logType;
                // SetFilter always asks the driver for reads and writes; choosing between Read,
                // Write and Delete happens in DoReadLog and OnLog.
                if (_hDevice != IntPtr.Zero) SetFilter();
            }
        }

        /// <summary>
        /// Files delete limit
        /// </summary>
        public int FilesDeleteLimit
        {
            get
            {
                _filesDeleteLimit = Settings.Instance.FilesDeleteLimit;
                return _filesDeleteLimit;
            }
            set
            {
                _filesDeleteLimit = value;
                // The value goes to IxrorioTrace and Settings; the getter later reads it back from
                // Settings.
                IxrorioTrace.FilesDeleteLimit = _filesDeleteLimit;
                Settings.Instance.FilesDeleteLimit = _filesDeleteLimit;
            }
        }

        /// <summary>
        /// File create period in sec
        /// </summary>
        public int FileCreatePeriod
        {
            get
            {
                _fileCreatePeriod = Settings.Instance.FileCreatePeriod;
                return _fileCreatePeriod;
            }
            set
            {
                _fileCreatePeriod = value;
                IxrorioTrace.FileCreatePeriod = _fileCreatePeriod;
                Settings.Instance.FileCreatePeriod = _fileCreatePeriod;
            }
        }

        /// <summary>
        /// Resolve Sid.
        /// </summary>
        public bool IncludeSID
        {
            get
            {
                _includeSid = Settings.Instance.IncludeSID;
                return _includeSid;
            }
            set
            {
                _includeSid = value;
                Settings.Instance.IncludeSID = _includeSid;
                // The SID mode is resent only once the device is open; otherwise DoRun reads it
                // from Settings and sends it.
                if (_hDevice != IntPtr.Zero) SetSID();
            }
        }
        //Single instance FS monitor
        private static LogReader _instance;
        /// <summary>
        /// Backing fields refreshed from Settings by their getters.
        /// </summary>
        private int _filesDeleteLimit;
        private int _fileCreatePeriod;
        private string[] _inclFilters;
        private string[] _exclFilters;
        private bool _logDelete;

        /// <summary>
        /// Order matters: the dictionaries must exist before CurentDriveSet fills _dictDrives. The
        /// default type includes Delete, but no watchers exist until a setter asks for them. The
        /// timer is created stopped.
        /// </summary>
        protected LogReader()
        {
            _deleted = new Dictionary<string, LogRecord>();
            _deleteWatchers = new Dictionary<string, FileSystemWatcher>();
            _dictDrives = new Dictionary<char, long>();
            CurentDriveSet();
            _logType = LogType.Read | LogType.Write | LogType.Delete;
            _serviceManager = new SCM();
            // The read buffer is sized to STATS and allocated once here; DoReadLog reuses it for
            // every request.
            _nOutBufferSize = Marshal.SizeOf(typeof(STATS));
            _ptrOutBuff = Marshal.AllocHGlobal(_nOutBufferSize);
            _timer = new System.Timers.Timer(1000);
        }

        /// <summary>
        /// Get singleton instance
        /// </summary>
        /// <returns></returns>
        public static LogReader GetInstance()
        {
            // Double-checked creation: the unlocked test skips the lock once the instance exists,
            // and the second test inside the lock stops two threads from both constructing one.
            if (_instance == null)
            {
                lock (_syncLock)
                {
                    if (_instance == null)
                    {
                        _instance = new LogReader();
                    }
                }
            }
            return _instance;
        }


        /// <summary>
        /// Query service status
        /// </summary>
        /// <returns></returns>
        private SERVICE_STATE QueryServiceStatus()
        {
            // SERVICE_NONE is returned when there is no service manager or the query throws
            // Win32Exception, for example when the PCSMON service cannot be found or queried.
            SERVICE_STATE result = SERVICE_STATE.SERVICE_NONE;
            if (_serviceManager != null)
            {
                try
                {
                    SERVICE_STATUS_PROCESS serviceStatus;
                    _serviceManager.QueryService(SYS_NAME, out serviceStatus);
                    // A state value with no SERVICE_STATE member is still cast, and then Start and
                    // Stop reach their default branches and throw ArgumentOutOfRangeException.
                    return (SERVICE_STATE)Enum.ToObject(typeof(SERVICE_STATE), serviceStatus.dwCurrentState);
                }
                catch(Win32Exception)
                {
                  result = SERVICE_STATE.SERVICE_NONE;
                }
            }
            return result;
        }

        /// <summary>
        /// Reset statistics
        /// </summary>
        /// <returns></returns>
        private void SendZeroStat()
        {
            // Sends a request with no input or output buffers; any failure is turned into a
            // Win32Exception carrying the last Win32 error code.
            uint controlCode = ControlCode(1u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS);
            uint bytesReturned;
            if (
                !IODevice.DeviceIoControl(_hDevice, controlCode, IntPtr.Zero, 0, IntPtr.Zero, 0, out bytesReturned,
                                          0))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Start logging
        /// </summary>
        /// <returns></returns>
        private void StartFilter()
        {
            // Sent last in DoRun, after reset, SID, filter and drive mask.
            uint controlCode = ControlCode(5u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS);
            uint bytesReturned;
            bool result = IODevice.DeviceIoControl(_hDevice, controlCode, IntPtr.Zero, 0, IntPtr.Zero, 0, out bytesReturned,
                                                   0);
            if (!result)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Resolve Sid.
        /// </summary>
        private void SetSID()
        {
            // A single helper covers both modes: function 10 when SIDs are wanted and 11 when they
            // are not.
            uint controlCode = _includeSid ?
                ControlCode(10u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS) :
                ControlCode(11u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS);
            uint bytesReturned;
            bool result = IODevice.DeviceIoControl(_hDevice, controlCode, IntPtr.Zero, 0, IntPtr.Zero, 0, out bytesReturned,
                                                   0);
            if (!result)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
        }

        /// <summary>
        /// Set filter
        /// </summary>
        /// <returns></returns>
        private void SetFilter()
        {
            // Function 6 sits in bits 2 and up of the code, adding 6 << 2 = 24 to the value
            // ControlCode builds.
            uint controlCode = ControlCode(6u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS);
            //Include filter
            var filterMy = new FILTER();
            // Both fields are 128 chars long, so an upper-cased filter or execution path longer
            // than 128 characters makes CopyTo throw ArgumentException before anything is sent.
            filterMy.excludefilter = new char[128];
            filterMy.includefilter = new char[128];
            if (!string.IsNullOrEmpty(_includeFilter))
            {
                char[] ch = _includeFilter.ToUpper().ToCharArray();
                ch.CopyTo(filterMy.includefilter, 0);
            }
            else
            {
                // An empty include filter is sent as "*"; OnLog still drops every event while
                // _includeFilter is empty.
                filterMy.includefilter[0] = '*';
            }
            if (!string.IsNullOrEmpty(_executionPath))
            {
                char[] ch = _executionPath.ToUpper().ToCharArray();
                // The execution path, upper-cased, is what the driver receives as its exclude
                // filter; the managed ExcludeFilter list is applied only in OnLog.
                ch.CopyTo(filterMy.excludefilter, 0);
            }
            // Reads and writes are always requested from the driver; LogType is applied in managed
            // code.
            filterMy.logreads = 1;
            filterMy.logwrites = 1;
            // The structure is marshalled into temporary unmanaged memory that the finally block
            // frees whether or not the request succeeds.
            IntPtr filterPointer = Marshal.AllocHGlobal(Marshal.SizeOf(filterMy));
            try
            {
                // fDeleteOld is true for memory that AllocHGlobal has just returned and that holds
                // no structure yet.
                Marshal.StructureToPtr(filterMy, filterPointer, true);
                uint bytesReturned;
                bool result = IODevice.DeviceIoControl(_hDevice, controlCode, filterPointer,
                                                       Marshal.SizeOf(filterMy),
                                                       IntPtr.Zero, 0, out bytesReturned, 0);

                if (!result)
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            finally
            {
                if (filterPointer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(filterPointer);
                    filterPointer = IntPtr.Zero;
                }
            }


        }

        /// <summary>
        /// Set drives mask
        /// </summary>
        /// <returns></returns>
        private void SetDrive()
        {
            // The mask is sent as an 8-byte long, and the same pinned address serves as input and
            // output buffer.
            uint controlCode = ControlCode(0u, EMethod.BUFFERED, IOFileAccess.FILE_ANY_ACCESS);
            long driveMask = _currDriveMask;
            // GCHandle.Alloc boxes a copy of the long, so the driver sees the mask as it was at
            // this moment; the handle is freed in finally.
            var gch = GCHandle.Alloc(driveMask, GCHandleType.Pinned);
            try
            {
                var ptr = gch.AddrOfPinnedObject();
                uint bytesReturned;
                bool result = IODevice.DeviceIoControl(_hDevice, controlCode, ptr, Marshal.SizeOf(driveMask), ptr,
                                                       Marshal.SizeOf(driveMask), out bytesReturned, 0);
                if (!result)
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            finally
            {
                gch.Free();
            }
        }

        /// <summary>
        /// Prepare IOCTL control code.
        /// </summary>
        /// <param name="function"></param>
        /// <param name="method"></param>
        /// <param name="access"></param>
        /// <returns></returns>
        private static uint ControlCode(uint function, EMethod method, IOFileAccess access)
        {
            // Packs the Windows IOCTL fields: device type in bits 16 and up, access in bits 14–15,
            // function in bits 2–13 and transfer method in bits 0–1; for example function 2 adds 2
            // << 2 = 8.
            return (uint)DEVICE_ADDRESS << 16 | (uint)access << 14 | function << 2 | (uint)method;
        }

        /// <summary>
        /// Runs on a timer thread. It repeatedly drains the driver's buffer until a request returns
        /// no bytes or one second has passed. Every exception, including a failed request, is
        /// swallowed, and the timer is turned back on unless Stop ran.
        /// </summary>
        private void DoReadLog(object sender, ElapsedEventArgs e)
        {
            // Turned off first so that a slow pass is not overlapped by the next one-second tick
            // on another thread.
            _timer.Enabled = false;
            uint controlCode = ControlCode(2u, EMethod.NEITHER, IOFileAccess.FILE_ANY_ACCESS);
            try
            {
                uint bytesReturned;
                // Start time of this pass, used below to leave the loop after about one second
                // even while the driver still returns data.
                var dwtcNow = DateTime.Now.Ticks;
                while (true)
                {
                    bool result = IODevice.DeviceIoControl(_hDevice, controlCode, IntPtr.Zero, 0, _ptrOutBuff,
                                                           _nOutBufferSize, out bytesReturned, 0);
                    if (!result)
                    {
                        throw new Win32Exception(Marshal.GetLastWin32Error());
                    }

                    // The loop exits when the driver returns zero bytes.
                    if (bytesReturned <= 0) break;

                    // The returned bytes are copied out at once because the next request
                    // overwrites the shared unmanaged buffer.
                    var statsBytes = new byte[bytesReturned];
                    Marshal.Copy(_ptrOutBuff, statsBytes, 0, statsBytes.Length);
                    int offset = 0;
                    LogRecord sessionRecord = null;
                    // Each record uses HEADER_SIZE + len bytes; EntryToString moves offset past
                    // it, so two records of len 40 and 16 end at offsets 64 and 104.
                    while (offset < statsBytes.Length)
                    {
                        // Null means fewer than 24 bytes remain, which ends parsing of this
                        // buffer.
                        var record = (ENTRY)RawDeserialize(statsBytes, offset, typeof(ENTRY));
                        if (record != null)
                        {
                            //Запись сесии событий двух записей read and write.
                            var logRecord = EntryToString(statsBytes, ref offset, record);
                            var strSplit = logRecord.Split('\t');

                            // Records sharing a sequence number are merged into one LogRecord: the
                            // first starts it, and the second with the same seq completes it and
                            // raises it if its LogType overlaps _logType.
                            if (sessionRecord == null)
                            {
                                //Processing first item.
                                //Create new write or read session.
                                sessionRecord = new LogRecord(record.seq);
                                sessionRecord.SetInfo(strSplit, _includeSid);
                            }
                            else if (sessionRecord.RecordID == record.seq)
                            {
                                //Add info and raise log event for current session.
                                sessionRecord.SetInfo(strSplit, _includeSid);

                                // The bitwise test passes when the record's type shares any flag
                                // with the configured type.
                                if ((_logType & sessionRecord.LogType) > 0)
                                {
                                    OnLog(null, new LogReaderArgument(sessionRecord));
                                }
                                sessionRecord = null;
                            }
                            else
                            {
                                //The session dont closed yet.
                                if (!string.IsNullOrEmpty(sessionRecord.RequestID) && (_logType & sessionRecord.LogType) > 0)
                                {
                                    // A new seq arrived before the current one got a partner, so
                                    // the unfinished record is raised alone, provided it has a
                                    // RequestID and a matching type, and a new one starts from the
                                    // current record.
                                    OnLog(null, new LogReaderArgument(sessionRecord));
                                }

                                //Clean object.
                                sessionRecord = null;

                                // The record that ended the old session becomes the first half of
                                // the new one.
                                sessionRecord = new LogRecord(record.seq);
                                record = null;//Set as unvalidate, it's will be for nex precessing.
                                sessionRecord.SetInfo(strSplit, _includeSid);
                            }
                        }
                        else break; // a short trailing fragment ends the buffer
                    }
                    DateTime tcNow = DateTime.Now;
                    // Elapsed time since the pass started; Seconds is the whole-second part, so
                    // the loop stops after at least one full second.
                    var span = TimeSpan.FromTicks(tcNow.Ticks - dwtcNow);

                    //We stop the read log stats if the processing is does too long .
                    if (span.Seconds >= 1) break;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                // Re-enabled unless Stop set _userStopLog; a pass that hit an exception still
                // re-arms the timer.
                if (!_userStopLog) _timer.Enabled = true;
            }
        }


        #region Helpers
        /// <summary>
        /// A filter extension of ".*" means any extension in CompareFilter.
        /// </summary>
        const string _wildCardExt = ".*";
        const string DELETED = "DELETED";
        const string READ = "READ";
        const string WRITE = "WRITE";
        const string IRP_MJ_CLOSE = "IRP_MJ_CLOSE";

        /// <summary>
        /// Reading all stats.
        /// </summary>
        /// <param name="stats"></param>
        /// <param name="offset"></param>
        /// <param name="record"></param>
        /// <returns></returns>
        private static string EntryToString(byte[] stats, ref int offset, ENTRY record)
        {
            // The text of a record is the len bytes that follow its 24-byte header at offset;
            // offset is moved to the start of the next record before returning.
            var pIn = Marshal.AllocHGlobal(record.len);
            Marshal.Copy(stats, offset + HEADER_SIZE, pIn, record.len);
            var recorded = new byte[record.len];
            Marshal.Copy(pIn, recorded, 0, recorded.Length);
            // For example offset 0 with len 40 reads bytes 24–63 and leaves offset at 64.
            offset = offset + (HEADER_SIZE + record.len);
            Marshal.FreeHGlobal(pIn);
            // The final byte of the record text is left out of the decoded string; a len of 0
            // makes the length -1 and GetString throws, which DoReadLog swallows.
            return Encoding.ASCII.GetString(recorded, 0, recorded.Length - 1);
        }

        /// <summary>
        /// Raw byte data to structure
        /// </summary>
        /// <param name="rawData"></param>
        /// <param name="position"></param>
        /// <param name="anyType"></param>
        /// <returns></returns>
        private static object RawDeserialize(byte[] rawData, int position, Type anyType)
        {
            // Returns null rather than throwing when the buffer cannot hold a full structure at
            // position; for a 100-byte buffer, position 80 plus 24 bytes reaches 104 and gives
            // null.
            int rawSize = Marshal.SizeOf(anyType);
            if (rawSize > rawData.Length)
                return null;
            // This check alone would cover the one above, since position is never negative here.
            if (position + rawSize > rawData.Length)
                return null;
            IntPtr buffer = Marshal.AllocHGlobal(rawSize);
            Marshal.Copy(rawData, position, buffer, rawSize);
            object retObj = Marshal.PtrToStructure(buffer, anyType);
            Marshal.FreeHGlobal(buffer);
            return retObj;
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases the device handle, the read buffer and the service manager handle. The timer
        /// and the delete watchers are left as they are.
        /// </summary>
        public void Dispose()
        {
            // Only a handle that DoRun actually opened is closed.
            if(_hDevice != IntPtr.Zero) FileOperation.CloseHandle(_hDevice);
            if (_ptrOutBuff != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_ptrOutBuff);
                _ptrOutBuff = IntPtr.Zero;
            }
            // Marks the SCM handle invalid instead of closing it, and only if it is still valid.
            if(!_serviceManager.IsInvalid) _serviceManager.SetHandleAsInvalid();
        }

        #endregion
    }
}
