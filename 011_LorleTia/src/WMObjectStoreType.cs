/*
 * Packs an object store's kind into the low four bits and adds independent option flags in the
 * higher bits.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("D6EE4930-C781-11D3-B3B4-00104B066E1A")]
    public enum WMObjectStoreType
    {
        WMObjectStoreTypeFSOfflineFlag = 0x100,
        WMObjectStoreTypeFSWriteThroughFlag = 0x400,
        WMObjectStoreTypeHSM = 0x80,
        WMObjectStoreTypeOldStyle = 3,
        WMObjectStoreTypePermanent = 2,
        WMObjectStoreTypeReadOnly = 0x10,
        WMObjectStoreTypeSendCompressed = 0x40,
        WMObjectStoreTypeTemporary = 1,
        /// <summary>
        /// Mask with 15 to get the kind: for 0x92, 0x92 &amp; 15 = 2 (Permanent), and the remaining
        /// bits 0x80 and 0x10 set HSM and ReadOnly.
        /// </summary>
        WMObjectStoreTypeTypeMask = 15,
        WMObjectStoreTypeUndefined = 0,
        WMObjectStoreTypeUsed = 0x20,
        WMObjectStoreTypeUseRights = 0x200
    }
}
