/*
 * Creates and removes a shortcut to an .msc console file during setup. Install reads context
 * parameters to decide whether to put the shortcut on the desktop, in Quick Launch, or both, and
 * points it at a file under the supplied target path. Uninstall and Rollback remove shortcuts of
 * that name from the all-users desktop, the current user's desktop and Quick Launch. Shortcut
 * creation and deletion go through the WSH COM shell, and their errors are swallowed so that a
 * failed shortcut does not fail the install.
 */
using System;
using System.IO;
using System.Configuration.Install;
using System.ComponentModel;
using IWshRuntimeLibrary;

namespace ShortcutInstaller
{
	/// <summary>
	/// This installer when run, will add a shortcut to the 
	/// Quick Launch bar and to the Desktop.
	/// </summary>
	[RunInstaller(true)]
	public class ShortcutIntaller : System.Configuration.Install.Installer
	{
		private const string SHORTCUT_NAME = "IXRORIO FSMonitoring Einstellungen";
		private const string DESKTOP_SHORTCUT_PARAM = "DESKTOP_SHORTCUT";
		private const string QUICKLAUNCH_SHORTCUT_PARAM = "QUICKLAUNCH_SHORTCUT";
		private const string TARGETPATH_PARAM = "TARGETPATH_PARAM";
		private System.ComponentModel.IContainer components = null;
		private string _targetPath;
	
		#region Clean up

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#endregion

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		#endregion

		#region Constructor

		public ShortcutIntaller()
		{
			InitializeComponent();
		}

		#endregion

		#region Helpers

		/// <summary>
		/// The Quick Launch path is built by appending a fixed subpath to the roaming application
		/// data folder.
		/// </summary>
		private static string QuickLaunchFolder
		{
			get
			{
				return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
					+ @"\Microsoft\Internet Explorer\Quick Launch";
			}
		}

		/// <summary>
		/// Reads TARGETPATH_PARAM on every access and joins it by plain concatenation with no
		/// separator, so the value must already end in a backslash. For example, "C:\App\" gives
		/// "C:\App\PCSFSMonitor.msc". Throws if the parameter is absent.
		/// </summary>
		private string ShortcutTarget
		{
			get
			{
				if (!this.Context.Parameters.ContainsKey(TARGETPATH_PARAM))
				{
					throw new Exception(
						string.Format("The {0} parameter has not been provided for the {1} class.",
						TARGETPATH_PARAM, this.GetType()));
				}

				_targetPath = this.Context.Parameters[TARGETPATH_PARAM];
				
				return _targetPath + "PCSFSMonitor.msc";
			}
		}
		
		private static string ShortcutDescription
		{
			get
			{
				return "File System Monitoring Einstellungen";
			}
		}
		#endregion

		#region Overrides

		public override void Install(System.Collections.IDictionary savedState)
		{
			base.Install (savedState);

			// Both shortcut parameters must be present even when empty, because presence is
			// checked before the value is read.
			if (!this.Context.Parameters.ContainsKey(DESKTOP_SHORTCUT_PARAM))
			{
				throw new Exception(
					string.Format("The {0} parameter has not been provided for the {1} class.",
						DESKTOP_SHORTCUT_PARAM, this.GetType()));
			}
			
			if (!this.Context.Parameters.ContainsKey(QUICKLAUNCH_SHORTCUT_PARAM))
			{
				throw new Exception(
					string.Format("The {0} parameter has not been provided for the {1} class.",
						QUICKLAUNCH_SHORTCUT_PARAM, this.GetType()));
			}

			// Any non-empty value, even "0", turns the shortcut on, and only an empty string turns
			// it off.
			bool createDesktopShortcut = Context.Parameters[DESKTOP_SHORTCUT_PARAM] != string.Empty;
			bool createQuicklaunchShortcut = Context.Parameters[QUICKLAUNCH_SHORTCUT_PARAM] != string.Empty;

			if (createDesktopShortcut)
			{
				string commonDesktopFolder = null;

				// try to get the Public Desktop first, if this is null use the current user's Desktop
				try
				{
					// The special-folder name is held in an object because the COM Item method
					// takes it by ref.
					object publicDesktop = "AllUsersDesktop";
					WshShell shell = new WshShellClass();
					commonDesktopFolder = ((IWshRuntimeLibrary.IWshShell3)shell).SpecialFolders.Item(ref publicDesktop).ToString();
				}
				catch (Exception)
				{
				}
				// If the COM lookup threw, the folder is still null, so the current user's desktop
				// is used instead.
				if(commonDesktopFolder == null)
					commonDesktopFolder = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);

				// ShortcutTarget is read only here and below, so a missing target parameter throws
				// only when at least one shortcut is requested.
				CreateShortcut(commonDesktopFolder, SHORTCUT_NAME, this.ShortcutTarget, ShortcutDescription);
			}

			if (createQuicklaunchShortcut)
			{
				CreateShortcut(QuickLaunchFolder, SHORTCUT_NAME, this.ShortcutTarget, ShortcutDescription);
			}
		}

		public override void Uninstall(System.Collections.IDictionary savedState)
		{
			base.Uninstall(savedState);
			this.DeleteShortcuts();
		}

		public override void Rollback (System.Collections.IDictionary savedState)
		{
			base.Rollback(savedState);
			this.DeleteShortcuts();
		}

		#endregion

		#region Operations

		/// <summary>
		/// Writes folder\name.lnk and ignores any COM or save failure, so the install continues
		/// without that shortcut.
		/// </summary>
		private static void CreateShortcut(string folder, string name, string target, string description)
		{
			string shortcutPath = Path.Combine(folder, name + ".lnk");

			try
			{
				WshShell shell = new WshShellClass();
				IWshShortcut shortcut = (IWshShortcut)((IWshRuntimeLibrary.IWshShell3)shell).CreateShortcut(shortcutPath);
				shortcut.TargetPath = target;
				shortcut.Description = description;
				shortcut.Save();
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Tries every location, whatever was chosen at install, because those choices are not
		/// stored in savedState.
		/// </summary>
		private void DeleteShortcuts()
		{
			try
			{
				object publicDesktop = "AllUsersDesktop";
				WshShell shell = new WshShellClass();
				string commonDesktopFolder = ((IWshRuntimeLibrary.IWshShell3)shell).SpecialFolders.Item(ref publicDesktop).ToString();
				DeleteShortcut(commonDesktopFolder, SHORTCUT_NAME);
			}
			catch (Exception)
			{
			}

			// The current user's desktop is also cleared, since Install may have fallen back to
			// it.
			DeleteShortcut(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), SHORTCUT_NAME);
			DeleteShortcut(QuickLaunchFolder, SHORTCUT_NAME);
		}

		/// <summary>
		/// A missing file is skipped, and a failed delete is ignored.
		/// </summary>
		private static void DeleteShortcut(string folder, string name )
		{		
			string shortcutPath = Path.Combine(folder, name + ".lnk");
			FileInfo f = new FileInfo(shortcutPath);
			if (f.Exists)
			{
				try
				{
					f.Delete();
				}
				catch (Exception)
				{
				}
			}
		}
		#endregion
	}
}
