/*
 * Lists the kinds of object relation as integer codes, for example the kind read through the
 * aWMObjectRelationType properties.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("BA36F7B0-1F45-11D3-B2EE-00104B066E1A")]
    public enum WMObjectRelationType
    {
        WMObjectRelationTypeBitwiseList = 3,
        WMObjectRelationTypeFulltextList = 8,
        WMObjectRelationTypeList = 2,
        WMObjectRelationTypeObject = 1,
        WMObjectRelationTypeObjectByName = 5,
        WMObjectRelationTypeRightsList = 4,
        WMObjectRelationTypeTableList = 6,
        /// <summary>
        /// Zero is the enum's default value, so an uninitialised field reads as Undefined.
        /// </summary>
        WMObjectRelationTypeUndefined = 0,
        WMObjectRelationTypeUserOrGroupObject = 7
    }
}
