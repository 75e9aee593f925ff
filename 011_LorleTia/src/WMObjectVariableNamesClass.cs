/*
 * Wraps a COM collection of variable names that can be read by index, enumerated with foreach, or
 * reloaded through Refresh.
 */
using System;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.CustomMarshalers;

namespace LorleTia
{
    /// <summary>
    /// DefaultMember("Item") together with DispId 0 on Item makes Item the default member for
    /// late-bound callers.
    /// </summary>
    [DefaultMember("Item"), TypeLibType((short) 2), ClassInterface((short) 0), ComImport, Guid("E36D3A7B-1FCE-11D3-B2EF-00104B066E1A")]
    public class WMObjectVariableNamesClass : IWMObjectVariableNames, WMObjectVariableNames, IEnumerable
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0)]
        public virtual extern string Item([In] int ulIndex);
        /// <summary>
        /// DispId -4 is the standard new-enumerator id, and the custom marshaler turns the COM
        /// IEnumVARIANT into an IEnumerator, so foreach works over the names.
        /// </summary>
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", MarshalCookie="")]
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4), TypeLibFunc((short) 1)]
        public virtual extern IEnumerator GetEnumerator();
        /// <summary>
        /// Refresh is dispatch member 3 and takes no arguments and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        public virtual extern void Refresh();
    }
}
