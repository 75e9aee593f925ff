using System;
using System.Collections.Generic;
using System.Collections;
using System.ServiceProcess;
using System.IO;
using System.ComponentModel;
using System.Security.Principal;

using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;

using TORBELIO.FSMonitoring.Service.Common;
using TORBELIO.Licensing.Runtime;
using License = TORBELIO.Licensing.Runtime.License;
using TORBELIO.FSMonitoring.Service.LogWriter;

namespace TORBELIO.FSMonitoring.Service.Implementation
{
	#region FSMonitoring class

	/// <summary>
	/// The file system monitoring service.
	/// </summary>
	public class FSMonitoring: ServiceBase, IMonitor
	{
		private const string _format = "{0}|{1}|{2}|{3}|{4}|{5}|{6}";
		/// <summary>
		/// The high level class of Service managed code API. 
		/// </summary>
		private static LogReader _logReader;
		private IpcServerChannel _serverChannel;
		/// <summary>
		/// Path for log execution files.
		/// </summary>
		private static string _executionPath;
		private System.ComponentModel.IContainer components;
		
		/// <summary>
		/// Initializes a new instance of the FSMonitoring class.
		/// </summary>
		public FSMonitoring()
		{
			InitializeComponent();
			License.LicenseProductName = "TORBELIO FSMonitoring";
			License.LicenseKey = "TestApp";
			License.TrialTimeOutDays = 14;
		}

		#region ServiceBase members

		/// <param name="sender">The source of the event.</param>
		/// <param name="e">Represents the LogReader arguments.</param>
		private void logReader_Loged(object sender, LogReaderArgument e)
		{
			if (!AllowRun())
			{
				StopLogging();
				return;
			}

			if (e.Record != null)
			{
				string processName;
				string programFile = Common.Utils.ExGetProcessInfoByPID(e.Record.ProcessID, out processName);

				IxrorioTrace.InfoFormat(_format,
							programFile.Equals(String.Empty) ? processName : programFile,
							e.Record.DateTime,
							e.Record.ProcessID,
							e.Record.ProcessName,
							e.Record.RequestID,
							e.Record.Path,
							e.Record.Info);
			}
		}

		/// <summary>
		/// Sand a command to start the service.
		/// </summary>
		protected override void OnStart(string[] args)
		{
			OperatingSystem oSystem = System.Environment.OSVersion;
			if (oSystem.Version.Major == 5 && oSystem.Version.Minor >= 2)
			{
				this.RequestAdditionalTime(120000);
			}

			if (!License.IsLicense() && License.IsTimeOut())
			{
				return;
			}

			SecurityIdentifier securityIdentifier = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
			NTAccount account = (NTAccount)securityIdentifier.Translate(typeof(NTAccount));

			IDictionary portInfo = new Hashtable();
			portInfo.Add("portName", "FSMonitorSrv");
			portInfo.Add("authorizedGroup", account.Value);
			portInfo.Add("impersonationLevel", "None");

			_serverChannel = new IpcServerChannel(portInfo, null);
			try
			{
				ChannelServices.RegisterChannel(_serverChannel, false);
				RemotingConfiguration.RegisterWellKnownServiceType(typeof(FSMonitoring), "FSMonitor", WellKnownObjectMode.Singleton);

				_logReader = LogReader.GetInstance();
				SetupLogReader();

				_executionPath = Path.GetFullPath(IxrorioTrace.FullPath);
				_logReader.ExecutionPath = _executionPath;

				_logReader.Loged += new Log(logReader_Loged);

				if (_logReader.IncludeFilter.Length != 0 && Settings.Instance.Started)
				{
					StartLogging();
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
				throw;
			}
		}

		/// <summary>
		/// Sand a command to stop the service.
		/// </summary>
		protected override void OnStop()
		{
			if (_serverChannel == null || _logReader == null)
			{
				return;
			}

			try
			{
				ChannelServices.UnregisterChannel(_serverChannel);
				_logReader.Stop();
			}
			catch (Win32Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
		}

		#endregion

		private static void SetupLogReader()
		{
			if (_logReader != null)
			{
				_logReader.IncludeFilter = Settings.Instance.IncludeFilter;
				_logReader.ExcludeFilter = Settings.Instance.ExcludeFilter;
				_logReader.LogType = Settings.Instance.LogType;
				_logReader.CurrentDriveMask = Settings.Instance.CurrentDriveMask;
			}
		}

		public static bool AllowRun()
		{
			if (License.IsLicense())
			{
				return true;
			}
			if (!License.IsTimeOut())
			{
				return true;
			}
			return false;
		}

		#region IMonitor members

		/// <summary>
		/// Enables the Service to log a file operation.
		/// </summary>
		public void StartLogging()
		{
			_logReader.Start();
			Settings.Instance.Started = true;
		}

		/// <summary>
		/// Closes the Service to log a file operation.
		/// </summary>
		public void StopLogging()
		{
			_logReader.Stop();
			Settings.Instance.Started = false;
		}

		/// <summary>
		/// Add a drive to track.
		/// </summary>
		/// <param name="drive"></param>
		public void HookDrive(int drive)
		{
			_logReader.HookDrive(drive);
		}

		/// <summary>
		/// Remove a a drive.
		/// </summary>
		/// <param name="drive"></param>
		public void UnhookDrive(int drive)
		{
			_logReader.UnhookDrive(drive);
		}

		/// <summary>
		/// The input filter.
		/// </summary>
		public string IncludeFilter
		{
			get
			{
				return _logReader.IncludeFilter;
			}
			set
			{
				_logReader.IncludeFilter = value;
			}
		}

		/// <summary>
		/// The excluded filter.
		/// </summary>
		public string ExcludeFilter
		{
			get
			{
				return _logReader.ExcludeFilter;
			}
			set
			{
				_logReader.ExcludeFilter = value;
			}
		}

		/// <summary>
		/// The type of the log.
		/// </summary>
		public uint LogType
		{
			get
			{
				return (uint)_logReader.LogType;
			}
			set
			{
				_logReader.LogType = (Common.LogType)value;
			}
		}

		/// <summary>
		/// The files deletion limit.
		/// </summary>
		public int FilesDeleteLimit
		{
			get
			{
				return _logReader.FilesDeleteLimit;
			}
			set
			{
				_logReader.FilesDeleteLimit = value;
			}
		}

		/// <summary>
		/// The timer period in seconds for creation of temporary files and then their deletion.
		/// </summary>
		public int FileCreatePeriod
		{
			get
			{
				return _logReader.FileCreatePeriod;
			}
			set
			{
				_logReader.FileCreatePeriod = value;
			}
		}

		/// <summary>
		/// The Service status.
		/// </summary>
		public SERVICE_STATE Status
		{
			get
			{
				return _logReader.Status;
			}
		}

		/// <summary>
		/// Path for logging.
		/// </summary>
		public string TracePath
		{
			get
			{
				return IxrorioTrace.TracePath;
			}
			set
			{
				IxrorioTrace.TracePath = value;

				string path = Path.GetFullPath(IxrorioTrace.FullPath);

				_logReader.ExecutionPath = _logReader.ExecutionPath.Replace(_executionPath, path);
				_executionPath = path;
			}
		}

		/// <summary>
		/// All avaible drives.
		/// </summary>
		public Dictionary<char, Int64> AllDrives
		{
			get
			{
				return _logReader.AllDrives;
			}
		}

		public bool IsRunning
		{
			get
			{
				return _logReader.IsRunning;
			}
		}

		/// <summary>
		/// Drives for track.
		/// </summary>
		public Int64 CurrentDriveMask
		{
			get
			{
				return _logReader.CurrentDriveMask;
			}
		}

		/// <summary>
		/// Deleting logs at the end of operation file system.
		/// </summary>
		public bool LogDelete
		{
			get
			{
				return _logReader.LogDelete;
			}
			set
			{
				_logReader.LogDelete = value;
			}
		}

		#endregion

		#region IDisposable members

		/// <summary>
		/// Releases the unmanaged resources used by the service and optionally releases the managed resources.
		/// </summary>
		/// <param name="disposing">True to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				_logReader.Dispose();
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify.
		/// The content of the method should not be modified by the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.ServiceName = "FSMonitoring";
		}

		#endregion
	}

	#endregion
}
