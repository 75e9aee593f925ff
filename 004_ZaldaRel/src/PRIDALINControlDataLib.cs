/*
 * Declares managed entry points for a COM object's calls that get, set, enumerate and delete
 * values identified by an integer id, optionally narrowed by a value name and then a key name,
 * plus calls that answer questions about paths and drives, and a hidden sink class for the
 * object's event interface. Creating PRIDALINControlDataClass with new activates the COM class
 * whose CLSID is its Guid attribute, so that class must be registered on the machine. Every method
 * is extern with InternalCall, so the runtime forwards each call to the COM object and nothing is
 * computed or cached in managed code. Strings cross as BSTRs and object values as VARIANTs. No
 * method preserves its signature, so a failing HRESULT reaches the caller as an exception, not a
 * return code.
 */
#pragma warning disable CS1591

namespace ZaldaRel {
    
    
    /// <summary>
    /// Sink object for the _IAISControlDataEvents interface; its body adds only the cookie field
    /// and a constructor. FHidden keeps it out of type-library browsing, and
    /// ClassInterfaceType.None gives it no automatic class interface, so COM sees it only through
    /// the interfaces it implements. Being sealed with an internal constructor, it can be created
    /// only by code inside this assembly.
    /// </summary>
    [global::System.Runtime.InteropServices.ClassInterfaceAttribute(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute(global::System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class _IAISControlDataEvents_SinkHelper : _IAISControlDataEvents {
        
        /// <summary>
        /// Public so the code that connects this sink can store the connection cookie on it; by COM
        /// connection-point convention the same cookie must be handed back to disconnect this sink,
        /// so losing or overwriting it leaves the connection in place.
        /// </summary>
        public int m_dwCookie;
        
#pragma warning disable CS0108
        internal _IAISControlDataEvents_SinkHelper() {
            this.m_dwCookie = 0;
        }
#pragma warning restore CS0108
    }
    
    /// <summary>
    /// ComImport class whose methods have no managed bodies; the runtime routes each call through
    /// the COM object created from the Guid CLSID. The ComSourceInterfaces string lists event
    /// interface names separated and ended by null characters, so the trailing "\0\0" must stay if
    /// more names are added. DispId numbers are what late-bound callers dispatch on, so renumbering
    /// any of them breaks those callers; get_ and set_ pairs that share a DispId (8, 9, 31, 35)
    /// form one indexed property each.
    /// </summary>
    [global::System.Runtime.InteropServices.ComImportAttribute()]
    [global::System.Runtime.InteropServices.GuidAttribute("D7AEF63C-B047-11D2-B896-00104B071DD4")]
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute(((short)(2)))]
    [global::System.Runtime.InteropServices.ComSourceInterfacesAttribute("ZaldaRel._IAISControlDataEvents\0\0")]
    [global::System.Runtime.InteropServices.ClassInterfaceAttribute(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class PRIDALINControlDataClass : IAISControlData, PRIDALINControlData, _IAISControlDataEvents_Event {
        
        /// <summary>
        /// Reads the value for lDataId as a string; the returned BSTR is converted to a managed
        /// string by the marshaler, which also frees the native copy. Its write counterpart is
        /// SetStringValue at DispId 17, taking the same id.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern string GetStringValue([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Returns the value as an unsigned 32-bit number. Casting to int wraps large values:
        /// 4294967295 becomes -1 in an unchecked context and throws OverflowException in a checked
        /// one, so keep the result as uint unless the range is known.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern uint GetIntValue([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Returns a uint for lDataId alone; GetSizeEx adds a value name and GetSizeEx2 adds a key
        /// name before that value name, and all three carry the same cast caution as GetIntValue.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern uint GetSize([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Returns the value as a VARIANT unpacked into object, so the managed type depends on what
        /// the component puts in it; a VARIANT holding an array of unsigned bytes arrives as
        /// byte[], so check the type before casting.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern object GetBinaryValue([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Returns an int for lDataId; DispId 5 is not used by this class. Its index-based partner
        /// is get_ValueNameAt, which takes the same lDataId plus an index; each is a separate call
        /// to the COM object, and nothing in this class keeps state between them.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern int EnumValueNames([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Getter of a read-only indexed property at DispId 7 (SpecialName marks it as an accessor,
        /// and no setter is declared). It takes lDataId first and iIndex second, both plain ints
        /// passed by value.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual extern string get_ValueNameAt([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.In()] int iIndex);
        
        /// <summary>
        /// Getter half of the indexed property at DispId 8, shared with set_AnyValue. Returning
        /// object lets the caller receive whatever VARIANT type the component supplies, unlike the
        /// typed GetStringValue, GetIntValue and GetBinaryValue calls.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual extern object get_AnyValue([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Setter half of DispId 8. The managed object is packed into a VARIANT by default rules: a
        /// string becomes a BSTR, an int VT_I4, a uint VT_UI4, a byte[] a SAFEARRAY of bytes, and
        /// null becomes VT_EMPTY.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual extern void set_AnyValue([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] [global::System.Runtime.InteropServices.In()] object pVal);
        
        /// <summary>
        /// Getter of the indexed property at DispId 9; like get_AnyValue but a value name follows
        /// lDataId. A null managed string is sent as a null BSTR, and what the component does with
        /// that is decided on its side.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(9)]
        public virtual extern object get_AnyValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Setter of DispId 9; the order is id, value name, then the value, which is last as COM
        /// property puts require.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(9)]
        public virtual extern void set_AnyValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] [global::System.Runtime.InteropServices.In()] object pVal);
        
        /// <summary>
        /// Takes lMyKey and a value name and returns a uint; no setter exists for DispId 10.
        /// get_TypeEx2 is the form that also takes a key name between the id and the value name.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(10)]
        public virtual extern uint get_TypeEx([global::System.Runtime.InteropServices.In()] int lMyKey, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// String read narrowed by a value name; this is the middle of the three string getters,
        /// between GetStringValue (id only) and GetStringValueEx2 (id, key name, value name).
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(11)]
        public virtual extern string GetStringValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Integer read narrowed by a value name; the uint result follows the same wrap rule as
        /// GetIntValue, where 4294967295 cast to int gives -1.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(12)]
        public virtual extern uint GetIntValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Binary read narrowed by a value name; the VARIANT result needs the same type check as
        /// GetBinaryValue before it is cast.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(13)]
        public virtual extern object GetBinaryValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Takes no id at all and returns a uint, so it is the one counting call here that is not
        /// scoped by lDataId.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(14)]
        public virtual extern uint CountAvailableKeys();
        
        /// <summary>
        /// Read-only indexed property at DispId 16 (15 is not used here), taking lMyKey and
        /// returning a string.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(16)]
        public virtual extern string get_Info([global::System.Runtime.InteropServices.In()] int lMyKey);
        
        /// <summary>
        /// Writes a string for lDataId at DispId 17; the managed string is copied into a BSTR for
        /// the call.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual extern void SetStringValue([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string pVal);
        
        /// <summary>
        /// Value name comes before the value, and both are strings, so swapping the two arguments
        /// still compiles and silently writes the name as the value.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(18)]
        public virtual extern void SetStringValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bstrVal);
        
        /// <summary>
        /// Takes a uint, so an int must be cast: unchecked, -1 passes as 4294967295, and in a
        /// checked context the cast throws before the call is made.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(19)]
        public virtual extern void SetIntValue([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.In()] uint dwVal);
        
        /// <summary>
        /// Integer write narrowed by a value name; the order is id, name, value, matching
        /// SetStringValueEx.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(20)]
        public virtual extern void SetIntValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.In()] uint dwVal);
        
        /// <summary>
        /// Size query narrowed by a value name; returns uint like GetSize and GetSizeEx2.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(21)]
        public virtual extern uint GetSizeEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Writes a binary value; varVal is packed into a VARIANT by the same rules as
        /// set_AnyValue, so a byte[] goes as a SAFEARRAY of bytes.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(22)]
        public virtual extern void SetBinaryValue([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] [global::System.Runtime.InteropServices.In()] object varVal);
        
        /// <summary>
        /// Binary write narrowed by a value name; the value is the last argument, after the id and
        /// the name.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(23)]
        public virtual extern void SetBinaryValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] [global::System.Runtime.InteropServices.In()] object varVal);
        
        /// <summary>
        /// Returns nothing, so the only sign of failure is an exception raised from the HRESULT.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(24)]
        public virtual extern void DeleteValue([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Delete narrowed by a value name; like DeleteValue, failure comes back only as an
        /// exception.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(25)]
        public virtual extern void DeleteValueEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Key name and value name are both strings and sit next to each other, so their order (key
        /// first, then value) is not caught by the compiler. Returns a uint at DispId 26 with no
        /// setter.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(26)]
        public virtual extern uint get_TypeEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Size query with both a key name and a value name; the key name comes first, as in every
        /// Ex2 method.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(27)]
        public virtual extern uint GetSizeEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Returns an int for lDataId; its index-based partner is get_KeyNameAt, which takes the
        /// same id and an index.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(28)]
        public virtual extern int EnumKeyNames([global::System.Runtime.InteropServices.In()] int lDataId);
        
        /// <summary>
        /// Read-only indexed getter at DispId 29 returning a string for lDataId and iIndex; the
        /// index is a plain int passed by value.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(29)]
        public virtual extern string get_KeyNameAt([global::System.Runtime.InteropServices.In()] int lDataId, int iIndex);
        
        /// <summary>
        /// Key-name form of EnumValueNames; its index-based partner get_ValueNameAtEx takes the
        /// same id and key name, but with the key name last.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(30)]
        public virtual extern int EnumValueNamesEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName);
        
        /// <summary>
        /// Argument order is id, index, then key name, which differs from the Ex2 methods where the
        /// key name follows the id directly.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(31)]
        public virtual extern string get_ValueNameAtEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.In()] int iIndex, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName);
        
        /// <summary>
        /// Setter half of DispId 31, so this indexed property can be written as well as read,
        /// unlike get_ValueNameAt. The string written is pVal, the last argument after id, index
        /// and key name.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(31)]
        public virtual extern void set_ValueNameAtEx([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.In()] int iIndex, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string pVal);
        
        /// <summary>
        /// String read with key name then value name; the result is a managed string converted from
        /// the returned BSTR.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(32)]
        public virtual extern string GetStringValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Integer read with key name then value name; returns uint, so the wrap rule of
        /// GetIntValue applies.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(33)]
        public virtual extern uint GetIntValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Binary read with key name then value name; the VARIANT result needs a type check before
        /// it is cast.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(34)]
        public virtual extern object GetBinaryValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Getter of the indexed property at DispId 35, the key-name form of get_AnyValueEx; both
        /// names are marshaled as BSTRs.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)]
        [global::System.Runtime.InteropServices.DispIdAttribute(35)]
        public virtual extern object get_AnyValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// Setter of DispId 35; the order is id, key name, value name, then the value packed into a
        /// VARIANT by the set_AnyValue rules.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(35)]
        public virtual extern void set_AnyValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] [global::System.Runtime.InteropServices.In()] object pVal);
        
        /// <summary>
        /// Takes a drive letter as a string and returns bool at DispId 39 (36 to 38 are not used
        /// here). With no MarshalAs on the return, a COM bool crosses as VARIANT_BOOL.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(39)]
        public virtual extern bool get_IsActiveVFSDrive([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsDrvLetter);
        
        /// <summary>
        /// Takes no input and returns a string; get_IsActiveVFSDrive takes a drive-letter string,
        /// so a result from this call can be passed straight into that one.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(40)]
        public virtual extern string FindActiveVFSDrive();
        
        /// <summary>
        /// Returns bool and fills four out strings from BSTRs, in the order DMS server, share,
        /// path, drive letter. If the call throws, no out value can be used, since C# treats them
        /// as assigned only after a normal return.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(43)]
        public virtual extern bool get_WMPathInfo([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsPath, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDMSServer, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszShare, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszPrinemexPath, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDriveLetter);
        
        /// <summary>
        /// Takes an id and a key name and returns a uint at DispId 44; DispIds 41 and 42 are not
        /// used here.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(44)]
        public virtual extern uint CreateKey([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName);
        
        /// <summary>
        /// Integer write with key name then value name, then the uint value; DispId 45, with 46 not
        /// used here.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(45)]
        public virtual extern void SetIntValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.In()] uint dwVal);
        
        /// <summary>
        /// Delete with key name then value name at DispId 47; a failure comes back only as an
        /// exception.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(47)]
        public virtual extern void DeleteValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName);
        
        /// <summary>
        /// Takes four arguments, three of them strings in a row: key name, value name, then the
        /// value. Putting them out of order still compiles.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(48)]
        public virtual extern void SetStringValueEx2([global::System.Runtime.InteropServices.In()] int lDataId, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsKeyName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsValueName, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bstrVal);
        
        /// <summary>
        /// Takes a path and an int of flags and returns one string instead of the four out strings
        /// that get_WMPathInfo fills.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(49)]
        public virtual extern string GetWMPathInfoEx([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsPath, [global::System.Runtime.InteropServices.In()] int lFlags);
        
        /// <summary>
        /// Same four out strings in the same order as get_WMPathInfo, plus a fifth out, pActive, a
        /// bool that crosses as VARIANT_BOOL. All outs are usable only if the call returns
        /// normally.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(50)]
        public virtual extern bool get_WMPathInfo2([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsPath, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDMSServer, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszShare, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszPrinemexPath, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDriveLetter, out bool pActive);
        
        /// <summary>
        /// Takes an int of flags and returns a uint at DispId 51; no setter exists for this
        /// property.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        [global::System.Runtime.InteropServices.DispIdAttribute(51)]
        public virtual extern uint get_VFSDriverType([global::System.Runtime.InteropServices.In()] int lFlags);
        
        /// <summary>
        /// Takes path, flags, alias, share, drive letter and DMS server in that order, while
        /// get_WMPathInfo returns server, share, path, drive letter, so its outputs must be
        /// reordered before being passed here. All five strings travel as BSTRs.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(52)]
        public virtual extern string GetFSPathFrom([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsPath, [global::System.Runtime.InteropServices.In()] int lFlags, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsAlias, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsShare, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsDriveLetter, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] [global::System.Runtime.InteropServices.In()] string bsDMSServer);
    }
}
#pragma warning restore CS1591
