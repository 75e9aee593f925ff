using System;
using System.Diagnostics;

namespace TORBELIO.FSMonitoring.Service.Common
{
    public static class Utils
    {
        /// <summary>
        /// The program file of the process with that id, or an empty string when it can't be read;
        /// processName gets the process's name, or an empty string when no such process runs.
        /// </summary>
        public static string ExGetProcessInfoByPID(int pid, out string processName)
        {
            processName = string.Empty;
            try
            {
                using (Process process = Process.GetProcessById(pid))
                {
                    processName = process.ProcessName;
                    return process.MainModule.FileName;
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }
    }
}
