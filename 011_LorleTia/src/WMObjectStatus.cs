/*
 * Gives named bit values for an object's status word, alongside a second, separate set in
 * WMObjectStatus2. Several names share one value: 0x400 is AttrDBIndex, HasExtension and LoggedIn,
 * and 0x4000000 is ArchiveCertified, BinaryReadOnly and ParentOwnerRights, so a set bit does not
 * say which name applies. Without a Flags attribute, ToString on a combined value such as 0x21
 * prints the number instead of names.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("4D0CF1E0-1F35-11D3-B2EE-00104B066E1A")]
    public enum WMObjectStatus
    {
        WMObjectStatusAdminEdit = 0x80,
        WMObjectStatusArchived = 0x2000,
        WMObjectStatusArchiveCertified = 0x4000000,
        WMObjectStatusAsyncProxyBinary = 0x2000000,
        WMObjectStatusAttrDBIndex = 0x400,
        WMObjectStatusBinaryReadOnly = 0x4000000,
        WMObjectStatusCheckOutEditOnly = 0x800000,
        /// <summary>
        /// Created is 0 and has no bit, so a test like (status &amp; WMObjectStatusCreated) != 0 is
        /// never true, and Enum.HasFlag with it always returns true.
        /// </summary>
        WMObjectStatusCreated = 0,
        WMObjectStatusDelegateUser = 0x2000,
        WMObjectStatusDeleted = 2,
        WMObjectStatusDirty = 0x20,
        WMObjectStatusEdit = 0x100,
        WMObjectStatusExternalHistory = 0x10000000,
        WMObjectStatusFulltextError = 0x20000,
        WMObjectStatusFulltextNeed = 0x1000,
        WMObjectStatusHasExtension = 0x400,
        WMObjectStatusHSMBinary = 0x40000000,
        WMObjectStatusInactive = 0x2000000,
        WMObjectStatusInUse = 0x1000000,
        /// <summary>
        /// IndexEdit and New share 4, just as Saved and SystemEdit share 8 further down.
        /// </summary>
        WMObjectStatusIndexEdit = 4,
        WMObjectStatusLifeCycleEditDenied = 0x20000000,
        WMObjectStatusLocked = 1,
        WMObjectStatusLoggedIn = 0x400,
        WMObjectStatusMainUser = 0x1000,
        WMObjectStatusManualArchived = 0x200000,
        WMObjectStatusManualFulltext = 0x2000000,
        WMObjectStatusMarkedForArchive = 0x100000,
        WMObjectStatusNew = 4,
        WMObjectStatusNoContentRead = 0x40,
        WMObjectStatusNoIndex = 0x200,
        WMObjectStatusNoRights = 0x8000,
        WMObjectStatusObjectDefault = 0x200000,
        WMObjectStatusOwnerRights = 0x800000,
        WMObjectStatusParentOwnerRights = 0x4000000,
        WMObjectStatusPermanentLock = 0x40000,
        WMObjectStatusPreVersion = 0x800,
        WMObjectStatusReadOnly = 0x10,
        WMObjectStatusRefresh = 0x4000,
        WMObjectStatusRelationLock = 0x80000,
        WMObjectStatusSaved = 8,
        WMObjectStatusSBX = 0x400000,
        WMObjectStatusSubscribe = 0x10000000,
        WMObjectStatusSystemEdit = 8,
        WMObjectStatusTemporary = 0x10000,
        WMObjectStatusTypeAssigned = 0x400000,
        WMObjectStatusUserWorkLock = 0x8000000,
        WMObjectStatusVersionable = 0x1000000,
        WMObjectStatusVirtual = 0x40,
        WMObjectStatusWorkLockEditOnly = 0x4000
    }

    /// <summary>
    /// These bits live in their own enum type, so they cannot be combined with WMObjectStatus
    /// values without a cast to int.
    /// </summary>
    [Guid("6F1E63CB-33DB-4F27-B6AA-D54EE8A98360")]
    public enum WMObjectStatus2
    {
        WMObjectStatus2ArchivedHashMD5 = 8,
        WMObjectStatus2ArchivedHashSHA = 0x10,
        WMObjectStatus2CopyDirCopyRights = 4,
        WMObjectStatus2DirCopyRights = 2,
        WMObjectStatus2DocCopyRights = 1
    }
}
