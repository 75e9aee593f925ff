using System;
using System.Collections;
using System.ServiceProcess;
using System.ComponentModel;
using System.Configuration.Install;

namespace Implementation
{	
	[RunInstaller(true)]
	public class FSMonitorimgInstaller : Installer
	{
		private const string SERVICE_NAME = "FSMonitoring";
		private System.ComponentModel.IContainer components;
		private ServiceProcessInstaller serviceProcessInstaller;
		private ServiceInstaller serviceInstaller;

		#region Component Designer generated code
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.serviceProcessInstaller = new ServiceProcessInstaller();
			this.serviceInstaller = new ServiceInstaller();
			// 
			// serviceProcessInstaller
			// 
			this.serviceProcessInstaller.Account = ServiceAccount.LocalSystem;
			this.serviceProcessInstaller.Installers.AddRange(new Installer[] {
            this.serviceInstaller});
			this.serviceProcessInstaller.Password = null;
			this.serviceProcessInstaller.Username = null;
			// 
			// serviceInstaller
			// 
			this.serviceInstaller.Description = "Protokolliert die Aktivität des Dateisystems.";
			this.serviceInstaller.DisplayName = "IXRORIO File System Monitoring";
			this.serviceInstaller.ServiceName = SERVICE_NAME;
			this.serviceInstaller.StartType = ServiceStartMode.Automatic;

			// Add installers to collection.
			Installers.AddRange(new Installer[] { this.serviceProcessInstaller });
		}

		#endregion

		/// <summary>
		/// Initializes a new instance of the FSMonitorimgInstaller class.
		/// </summary>
		public FSMonitorimgInstaller()
		{
			InitializeComponent();
		}

		#region Installer members

		/// <summary>
		/// Provides for specific actions and cleanup that must occur after a
		/// successful install
		/// </summary>
		public override void Commit(IDictionary savedState)
		{
			base.Commit(savedState);
			ServiceController[] scServices = ServiceController.GetServices();
			foreach (ServiceController scTemp in scServices)
			{
				ServiceControllerStatus sccsTemp;
				if (scTemp.ServiceName.Equals(SERVICE_NAME))
				{
					sccsTemp = scTemp.Status;
					if (sccsTemp == ServiceControllerStatus.Stopped)
					{
						scTemp.Start();
					}
				}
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
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion
	}
}
