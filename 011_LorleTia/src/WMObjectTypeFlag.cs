/*
 * Gives option bits for object types together with several named combinations of those bits.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("F90D65C1-4118-11D3-B31F-00104B066E1A")]
    public enum WMObjectTypeFlag
    {
        WMObjectTypeFlagArchivedVersionable = 0x100,
        WMObjectTypeFlagArchivePreVersion = 0x20,
        WMObjectTypeFlagBinaryReadOnly = 0x800,
        WMObjectTypeFlagCheckInMakeVersion = 0x10,
        WMObjectTypeFlagCheckOutEditOnly = 0x40,
        WMObjectTypeFlagDefault = 1,
        /// <summary>
        /// 0x609 combines HSMObjectStores 0x400, UseRights 0x200, TemplateUnits 8 and Default 1.
        /// </summary>
        WMObjectTypeFlagDefaultFlags = 0x609,
        /// <summary>
        /// 0x3ff8 sets every bit from 0x8 up through 0x2000, while Folder's 0x2288 sets only
        /// WorkLockEditOnly, UseRights, ReadOnly and TemplateUnits.
        /// </summary>
        WMObjectTypeFlagDocument = 0x3ff8,
        WMObjectTypeFlagFolder = 0x2288,
        WMObjectTypeFlagHSMObjectStores = 0x400,
        WMObjectTypeFlagIndex = 2,
        WMObjectTypeFlagReadOnly = 0x80,
        WMObjectTypeFlagSearch = 4,
        WMObjectTypeFlagTemplateUnits = 8,
        WMObjectTypeFlagUseRights = 0x200,
        WMObjectTypeFlagWorkLockEditOnly = 0x2000,
        WMObjectTypeFlagWorkLockMakeVersion = 0x1000
    }
}
