/*
 * Lists the kinds of object XML.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("FB748AF0-2C90-11D4-B410-00104B066E1A")]
    public enum WMObjectXMLType
    {
        WMObjectXMLTypeCheckInOut = 3,
        WMObjectXMLTypeExportImport = 2,
        WMObjectXMLTypeSelfContained = 1,
        /// <summary>
        /// Mask with 15 to read the kind from its low four bits.
        /// </summary>
        WMObjectXMLTypeTypeMask = 15,
        WMObjectXMLTypeUndefined = 0
    }
}
