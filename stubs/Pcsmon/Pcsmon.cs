// STAND-IN: the PCSMON kernel file-system filter driver, with the Windows calls that reach it
// (service control manager, DeviceIoControl, CloseHandle, GetLogicalDrives/GetDriveType), for a
// machine without it. It is no driver: it watches the hooked include paths of this machine with
// FileSystemWatcher and queues each change as the driver's records: two entries with the same
// sequence number, each a 24-byte header (seq, perftime, datetime, len) and the ASCII text
// "proc:pid\tREQUEST\tpath\tinfo\tresult\0". FileSystemWatcher gives no process, so proc:pid is
// "unknown:0". Drive letters mean nothing here: no drives are reported, and any hooked drive bit
// stands for this machine's one file tree.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Pcsmon
{
    /// <summary>
    /// GetLogicalDrives and GetDriveType of this machine: no drive letters.
    /// </summary>
    public static class Kernel32
    {
        public static uint GetLogicalDrives()
        {
            return 0;
        }

        /// <summary>
        /// DRIVE_NO_ROOT_DIR: no path here is a drive root.
        /// </summary>
        public static int GetDriveType(string rootPathName)
        {
            return 1;
        }
    }

    public static class Driver
    {
        public const string NAME = "PCSMON";
        private const int MAX_QUEUED = 10000;
        private static readonly IntPtr _device = new IntPtr(0x5043);
        private static readonly object _lock = new object();
        private static readonly Queue<byte[]> _records = new Queue<byte[]>();
        private static readonly List<FileSystemWatcher> _watchers = new List<FileSystemWatcher>();
        private static bool _running;
        private static bool _filtering;
        private static long _driveMask;
        private static string _include = string.Empty;
        private static string _exclude = string.Empty;
        private static uint _seq;

        /// <summary>
        /// StartService: the driver runs until the process ends.
        /// </summary>
        public static bool StartService(string name)
        {
            _running = name == NAME;
            return _running;
        }

        /// <summary>
        /// dwCurrentState of QueryServiceStatusEx: SERVICE_RUNNING (4) or SERVICE_STOPPED (1);
        /// ERROR_SERVICE_DOES_NOT_EXIST for another name.
        /// </summary>
        public static uint QueryState(string name)
        {
            if (name != NAME) throw new Win32Exception(1060);
            return _running ? 4u : 1u;
        }

        /// <summary>
        /// CreateFile on \\.\PCSMON: INVALID_HANDLE_VALUE while the driver is stopped.
        /// </summary>
        public static IntPtr Open(string name)
        {
            return _running && name == NAME ? _device : new IntPtr(-1);
        }

        public static bool Close(IntPtr handle)
        {
            return handle == _device;
        }

        /// <summary>
        /// The driver's control codes (device type 0x8300): 0 drive mask, 1 zero the buffer,
        /// 2 read records, 5 start filtering, 6 include/exclude filter, 10/11 with/without SID.
        /// </summary>
        public static bool DeviceIoControl(IntPtr handle, uint code, IntPtr inBuffer, int inSize, IntPtr outBuffer, int outSize, out uint bytesReturned)
        {
            bytesReturned = 0;
            if (handle != _device || code >> 16 != 0x8300) return false;
            lock (_lock)
            {
                switch ((code >> 2) & 0xFFF)
                {
                    case 0:
                        _driveMask = Marshal.ReadInt64(inBuffer);
                        Watch();
                        return true;
                    case 1:
                        _records.Clear();
                        return true;
                    case 2:
                        bytesReturned = Read(outBuffer, outSize);
                        return true;
                    case 5:
                        _filtering = true;
                        Watch();
                        return true;
                    case 6:
                        // FILTER: 256 bytes include filter, 256 exclude filter, logreads, logwrites.
                        _include = FilterText(inBuffer);
                        _exclude = FilterText(inBuffer + 256);
                        Watch();
                        return true;
                    case 10:
                    case 11:
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A 128-char filter slot: .NET's marshaller writes UTF-16 there, Mono's 8-bit chars.
        /// </summary>
        private static string FilterText(IntPtr slot)
        {
            byte[] bytes = new byte[256];
            Marshal.Copy(slot, bytes, 0, bytes.Length);
            string text = (bytes[1] == 0 ? Encoding.Unicode : Encoding.UTF8).GetString(bytes);
            return text.IndexOf('\0') < 0 ? text : text.Substring(0, text.IndexOf('\0'));
        }

        private static uint Read(IntPtr outBuffer, int outSize)
        {
            int offset = 0;
            while (_records.Count > 0 && offset + _records.Peek().Length <= outSize)
            {
                byte[] record = _records.Dequeue();
                Marshal.Copy(record, 0, outBuffer + offset, record.Length);
                offset += record.Length;
            }
            return (uint)offset;
        }

        /// <summary>
        /// Watches the directory that each include filter entry names, while filtering and while a
        /// drive is hooked. The driver gets the entries in upper case, so each is looked up ignoring case.
        /// </summary>
        private static void Watch()
        {
            foreach (FileSystemWatcher old in _watchers) old.Dispose();
            _watchers.Clear();
            if (!_running || !_filtering || _driveMask == 0) return;
            foreach (string entry in _include.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string directory = FindDirectory(entry);
                if (directory == null) continue;
                var watcher = new FileSystemWatcher(directory);
                watcher.IncludeSubdirectories = true;
                watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.LastWrite | NotifyFilters.Size;
                watcher.Created += (s, e) => Add("IRP_MJ_CREATE", e.FullPath, "Create");
                watcher.Changed += (s, e) => { if (File.Exists(e.FullPath)) Add("IRP_MJ_WRITE", e.FullPath, "Offset: 0 Length: " + new FileInfo(e.FullPath).Length); };
                watcher.Deleted += (s, e) => Add("IRP_MJ_CLOSE", e.FullPath, "Delete");
                watcher.Renamed += (s, e) => Add("IRP_MJ_SET_INFORMATION", e.OldFullPath, "Rename " + e.FullPath);
                watcher.EnableRaisingEvents = true;
                _watchers.Add(watcher);
            }
        }

        /// <summary>
        /// The deepest existing directory below the root along the entry's path, or null.
        /// </summary>
        private static string FindDirectory(string entry)
        {
            string found = null;
            string current = "/";
            foreach (string part in entry.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string next = null;
                foreach (string candidate in Directory.GetDirectories(current))
                {
                    if (string.Equals(Path.GetFileName(candidate), part, StringComparison.OrdinalIgnoreCase)) next = candidate;
                }
                if (next == null) break;
                found = current = next;
            }
            return entry.StartsWith("/") ? found : null;
        }

        private static void Add(string request, string path, string info)
        {
            if (_exclude.Length > 0 && path.StartsWith(_exclude, StringComparison.OrdinalIgnoreCase)) return;
            lock (_lock)
            {
                if (_records.Count >= MAX_QUEUED) _records.Dequeue();
                uint seq = ++_seq;
                byte[] first = Entry(seq, string.Format("unknown:0\t{0}\t{1}\t{2}\t", request, path, info));
                byte[] second = Entry(seq, "\t\t\t\tSUCCESS");
                byte[] pair = new byte[first.Length + second.Length];
                first.CopyTo(pair, 0);
                second.CopyTo(pair, first.Length);
                _records.Enqueue(pair);
            }
        }

        private static byte[] Entry(uint seq, string text)
        {
            byte[] data = Encoding.ASCII.GetBytes(text + "\0");
            byte[] entry = new byte[24 + data.Length];
            BitConverter.GetBytes(seq).CopyTo(entry, 0);
            BitConverter.GetBytes(Stopwatch.GetTimestamp()).CopyTo(entry, 4);
            BitConverter.GetBytes(DateTime.Now.ToFileTime()).CopyTo(entry, 12);
            BitConverter.GetBytes(data.Length).CopyTo(entry, 20);
            data.CopyTo(entry, 24);
            return entry;
        }
    }
}
