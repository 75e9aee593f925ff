/*
 * Connects over .NET Remoting IPC to a monitoring service's IMonitor object and passes logging
 * commands and settings through to it. The constructor checks that the service is ready, registers
 * the process-wide IPC client channel once, registers the well-known client type if none is
 * registered, and then obtains a proxy. All later members call that proxy. Only Start, Stop and
 * IsChannelReady check for a null proxy. Callers should check IsChannelReady before using the
 * other members, or they will get a NullReferenceException.
 */
using System;
using System.ServiceProcess;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting;
using TORBELIO.FSMonitoring.Service.Common;

namespace TORBELIO.FSMonitoring.Client.FSMonSheet
{
    public class ClientChannel : IDisposable
    {
        #region Fields

        private const string CHANNEL_NAME = "FSMChannel";
        private const string SERVICE_NAME = "FSMonitoring";
        /// <summary>
        /// Stays null if the service was not ready when the object was built. Because it is
        /// readonly it can never be set later, so a new ClientChannel is needed to retry.
        /// </summary>
        private readonly IMonitor monitorSrv = null;
        /// <summary>
        /// Set only by the instance that registered the channel. It stays null when a channel with
        /// this name already existed.
        /// </summary>
        private readonly IpcClientChannel _channel;
        #endregion

        #region Constructors

        public ClientChannel()
        {
            try
            {
                if (IsServiceReady())
                {
                    // Channel registration in ChannelServices is shared by the whole process, and
                    // registering the same name again throws. Later instances therefore reuse the
                    // existing channel and only fetch a proxy.
                    if (ChannelServices.GetChannel(CHANNEL_NAME) == null)
                    {                        
                            _channel = new IpcClientChannel(CHANNEL_NAME, new BinaryClientFormatterSinkProvider());
                            ChannelServices.RegisterChannel(_channel, false);
                            WellKnownClientTypeEntry[] remoteObjects = RemotingConfiguration.GetRegisteredWellKnownClientTypes();
                            // If any well-known client type is already registered, for any URL,
                            // this registration is skipped.
                            if (remoteObjects.Length == 0)
                            {
                                RemotingConfiguration.RegisterWellKnownClientType(typeof(IMonitor), "ipc://FSMonitorSrv/FSMonitor");
                            }
                    }
                    // Activator.GetObject only builds a proxy and does not contact the server.
                    // Connection failures therefore first appear on the first member call, not
                    // here.
                    monitorSrv = (IMonitor)Activator.GetObject(typeof(IMonitor), "ipc://FSMonitorSrv/FSMonitor");
                }

            }
            catch (Exception)
            {
                // Failures from registration or proxy creation reach the caller with their
                // original stack trace.
                throw;
            }
        }

        #endregion

        #region Public Methods

        private static bool IsServiceReady()
        {
            // Mono has no service list (ServiceController.GetServices): the service runs while its
            // IPC port, ipc://FSMonitorSrv (a socket in the temp folder), is there.
            return System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FSMonitorSrv"));
        }

        public bool IsChannelReady
        {
            get
            {
                // Reflects the service status on each call and whether a proxy was obtained
                // at construction.
                return monitorSrv != null && IsServiceReady();
            }
        }

        public void Start()
        {
            // Does nothing when no proxy was obtained. The same holds for Stop.
            if (monitorSrv != null)
                monitorSrv.StartLogging();
        }

        public void Stop()
        {
            if (monitorSrv != null)
                monitorSrv.StopLogging();
        }

        public string LogDirectory
        {
            get
            {
                return monitorSrv.TracePath;
            }
            set
            {
                monitorSrv.TracePath = value;
            }
        }

        public string IncludeFilter
        {
            get
            {
                return monitorSrv.IncludeFilter;
            }
            set
            {
                monitorSrv.IncludeFilter = value;
            }
        }

        public int FileCreatePeriod
        {
            get
            {
                return monitorSrv.FileCreatePeriod;
            }
            set
            {
                monitorSrv.FileCreatePeriod = value;
            }
        }

        public int FilesDeleteLimit
        {
            get
            {
                return monitorSrv.FilesDeleteLimit;
            }
            set
            {
                monitorSrv.FilesDeleteLimit = value;
            }
        }

        public LogType LogType
        {
            get
            {
                // The service's uint is cast without a range check, so a value that matches no
                // LogType member comes back as an unnamed enum value.
                return (LogType)monitorSrv.LogType;
            }
            set
            {
                // Any exception from the remote set is discarded, so a failed change is silent.
                // Read LogType back to confirm the new value.
                try
                {
                    monitorSrv.LogType = (uint)value;
                }
                catch (Exception)
                {
                }
            }
        }

        public bool LogDelete
        {
            get
            {
                return monitorSrv.LogDelete;
            }
            set
            {
                monitorSrv.LogDelete = value;
            }
        }

        public SERVICE_STATE Status 
        { 
            get
            {
                return monitorSrv.Status;
            }
        }

        public string ExcludeFilter
        {
            get
            {
                return monitorSrv.ExcludeFilter;
            }
            set
            {
                monitorSrv.ExcludeFilter = value;
            }
        }

        public bool IsRunning
        {
            get
            {
                return monitorSrv.IsRunning;
            }
        }
        #endregion


        /// <summary>
        /// Releases nothing: the registered channel stays in ChannelServices for later instances to
        /// reuse.
        /// </summary>
        public void Dispose()
        {
        }

        public void HookDrive(int driveIndx)
        {
            // The index goes to the service unchanged; no range check happens on this side.
            monitorSrv.HookDrive(driveIndx);
        }

        public void UnhookDrive(int driveIndx)
        {
            monitorSrv.UnhookDrive(driveIndx);
        }

        public System.Int64 CurrentDriveMask
        {
            get
            {
                return monitorSrv.CurrentDriveMask;
            }
        }

        public System.Collections.Generic.Dictionary<System.Char, System.Int64> AllDrives
        {
            get
            {
                return monitorSrv.AllDrives;
            }
        }
    }
}
