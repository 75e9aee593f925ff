using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Pcsmon;

namespace TORBELIO.FSMonitoring.Service
{
    /// <summary>
    /// Raised by LogReader for each file operation that passes its filters.
    /// </summary>
    public delegate void Log(object sender, LogReaderArgument e);

    /// <summary>
    /// The drive types of GetDriveType.
    /// </summary>
    public enum DriveType
    {
        DRIVE_UNKNOWN = 0,
        DRIVE_NO_ROOT_DIR = 1,
        DRIVE_REMOVABLE = 2,
        DRIVE_FIXED = 3,
        DRIVE_REMOTE = 4,
        DRIVE_CDROM = 5,
        DRIVE_RAMDISK = 6
    }
}

namespace TORBELIO.FSMonitoring.Service.Common
{
    /// <summary>
    /// Buffering method of an IOCTL code (bits 0-1).
    /// </summary>
    public enum EMethod : uint
    {
        BUFFERED = 0,
        IN_DIRECT = 1,
        OUT_DIRECT = 2,
        NEITHER = 3
    }

    /// <summary>
    /// Required access of an IOCTL code (bits 14-15).
    /// </summary>
    public enum IOFileAccess : uint
    {
        FILE_ANY_ACCESS = 0,
        FILE_READ_ACCESS = 1,
        FILE_WRITE_ACCESS = 2
    }

    /// <summary>
    /// The driver's read buffer: records of a 24-byte header and their text, back to back.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct STATS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 0x10000)]
        public byte[] data;
    }

    /// <summary>
    /// The driver's filter: include and exclude paths (';'-separated) and the operations to log.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct FILTER
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public char[] includefilter;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public char[] excludefilter;
        public int logreads;
        public int logwrites;
    }

    /// <summary>
    /// The service control manager as the log reader uses it for its driver (on this machine the
    /// stand-in in stubs/Pcsmon).
    /// </summary>
    public class SCM : SafeHandle
    {
        public SCM() : base(IntPtr.Zero, true)
        {
            SetHandle(new IntPtr(1));
        }

        public override bool IsInvalid
        {
            get { return handle == IntPtr.Zero; }
        }

        protected override bool ReleaseHandle()
        {
            return true;
        }

        public bool StartDriver(string name)
        {
            return Driver.StartService(name);
        }

        public void QueryService(string name, out SERVICE_STATUS_PROCESS status)
        {
            status = new SERVICE_STATUS_PROCESS();
            status.dwCurrentState = Driver.QueryState(name);
        }

        public IntPtr OpenDevice(string name)
        {
            IntPtr device = Driver.Open(name);
            if (device == new IntPtr(-1)) throw new Win32Exception(2);
            return device;
        }
    }

    public static class IODevice
    {
        public static bool DeviceIoControl(IntPtr hDevice, uint dwIoControlCode, IntPtr lpInBuffer, int nInBufferSize,
                                           IntPtr lpOutBuffer, int nOutBufferSize, out uint lpBytesReturned, int lpOverlapped)
        {
            return Driver.DeviceIoControl(hDevice, dwIoControlCode, lpInBuffer, nInBufferSize, lpOutBuffer, nOutBufferSize, out lpBytesReturned);
        }
    }

    public static class FileOperation
    {
        public static bool CloseHandle(IntPtr hObject)
        {
            return Driver.Close(hObject);
        }
    }
}
