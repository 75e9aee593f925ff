using System.ServiceProcess;
using System;
using System.Reflection;

namespace TORBELIO.FSMonitoring.Service.Implementation
{
	/// <summary>
	/// Main entry point of the Windows service.
	/// </summary>
	internal static class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		private static void Main(string[] args)
		{
			ServiceBase[] ServicesToRun = new ServiceBase[] { new FSMonitoring() };

			if (Environment.UserInteractive)
			{
				#region Start Service interactive

				Type t = typeof(ServiceBase);
				BindingFlags flags = BindingFlags.Instance | BindingFlags.NonPublic;
				MethodInfo m = t.GetMethod("OnStart", flags);

				foreach (ServiceBase service in ServicesToRun)
				{
					m.Invoke(service, new object[] { args });
				}

				Console.WriteLine("Press any key to exit");
				Console.Read();

				// stop all services
				foreach (ServiceBase service in ServicesToRun)
				{
					try
					{
						service.Stop();
					}
					catch (Exception ex)
					{
						Console.WriteLine(ex.Message);
					}
				}

				#endregion
			}
			else
			{
				ServiceBase.Run(ServicesToRun);
			}
		}
	}
}
