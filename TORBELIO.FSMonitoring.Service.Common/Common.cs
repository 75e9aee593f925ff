using System;
using System.Collections.Generic;

namespace TORBELIO.FSMonitoring.Service.Common
{
    /// <summary>
    /// The file operations that are logged.
    /// </summary>
    [Flags]
    public enum LogType
    {
        Read = 1,
        Write = 2,
        Delete = 4,
        Open = 8,
        Security = 16,
        All = Read | Write | Delete | Open | Security
    }

    /// <summary>
    /// The state of a Windows service (dwCurrentState), SERVICE_NONE when it can't be queried.
    /// </summary>
    public enum SERVICE_STATE
    {
        SERVICE_NONE = 0,
        SERVICE_STOPPED = 1,
        SERVICE_START_PENDING = 2,
        SERVICE_STOP_PENDING = 3,
        SERVICE_RUNNING = 4,
        SERVICE_CONTINUE_PENDING = 5,
        SERVICE_PAUSE_PENDING = 6,
        SERVICE_PAUSED = 7
    }

    /// <summary>
    /// The service's remote interface (ipc://FSMonitorSrv/FSMonitor) for the settings tools.
    /// </summary>
    public interface IMonitor
    {
        void StartLogging();
        void StopLogging();
        void HookDrive(int drive);
        void UnhookDrive(int drive);
        string IncludeFilter { get; set; }
        string ExcludeFilter { get; set; }
        uint LogType { get; set; }
        int FilesDeleteLimit { get; set; }
        int FileCreatePeriod { get; set; }
        SERVICE_STATE Status { get; }
        string TracePath { get; set; }
        Dictionary<char, Int64> AllDrives { get; }
        bool IsRunning { get; }
        Int64 CurrentDriveMask { get; }
        bool LogDelete { get; set; }
    }
}

namespace TORBELIO.FSMonitoring
{
    /// <summary>
    /// The unit of the trace files' delete limit; any other value counts in hours.
    /// </summary>
    public enum FileDeleteEnum
    {
        Hour = 0,
        Day = 1,
        Week = 2,
        Month = 3
    }
}
