/*
 * Three integer enumerations carrying Guid attributes; the first two use single-bit values that
 * can be combined with bitwise OR, while the third lists separate states.
 */
namespace LorleTia
{
    using System.Runtime.InteropServices;
	using System;
	
	/// <summary>
	/// WMServerModuleFlags
	/// </summary>
	[Guid("A5551E2D-2D0C-42A6-B7B8-C59ADD16352B")]
	public enum WMServerModuleFlags 
	{	// The following constants define flags that specifies which server modules to contact 
		WMServerModuleUndefined = 0,
		WMServerModuleWMIdxSv = 1,
		WMServerModuleWMConf = 2,
		WMServerModuleWMOMMC = 4,
		WMServerModuleWMFind = 8,
		/// <summary>
		/// 0xFFFF sets all low 16 bits, so it covers the four named module bits (1|2|4|8 = 15) plus
		/// twelve bits with no name here.
		/// </summary>
		WMServerModuleAll = 0xFFFF,
	}	

	/// <summary>
	/// WMSessionAdminFlag
	/// </summary>
	[Guid("8B17F2C6-4E56-4319-9053-32C4CBF39AEA")]
	public enum WMSessionAdminFlag 
	{	
		WMSessionAdminFlagUndefined = 0,
		WMSessionAdminFlagAsync = 1,
		WMSessionAdminFlagCancel = 2,
		WMSessionAdminFlagInitSysUGCache = 4,
		WMSessionAdminFlagFreeSysUGCache = 8,
		/// <summary>
		/// The hex values continue the powers of two, so Async|SyncProxyCache gives 0x11 and each
		/// option stays testable by mask.
		/// </summary>
		WMSessionAdminFlagSyncProxyCache = 0x10,
		WMSessionAdminFlagForceSyncProxyCache = 0x20,
		WMSessionAdminFlagSyncProxyReadCache = 0x40,
		WMSessionAdminFlagSyncProxyWriteCache = 0x80,
		WMSessionAdminFlagForceCleanUpProxyCache = 0x100,
	}	

	/// <summary>
	/// WMSessionCacheFlags
	/// </summary>
	[Guid("973A2779-11D1-47A4-9BC2-9E84188B7974")]
	public enum WMSessionCacheFlags 
	{
		WMSessionCacheFlagsDefault = 0,
		WMSessionCacheFlagsLoggedIn = 1,
		WMSessionCacheFlagsLoggedOut = 2,
	}
}
