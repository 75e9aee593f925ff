/*
 * Lists the modes an object stream can be opened in, with Undefined as the zero default.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("646D3F40-B6C9-11D3-B3AC-00104B066E1A")]
    public enum WMObjectStreamOpenMode
    {
        WMObjectStreamOpenModeProxySync = 4,
        WMObjectStreamOpenModeRead = 1,
        WMObjectStreamOpenModeReadWrite = 2,
        WMObjectStreamOpenModeUndefined = 0
    }
}
