/*
 * Declares the managed view of a COM interface so .NET code can call a native component by casting
 * a COM object to this type. The cast queries the object for the GUID below, and each call then
 * goes through the vtable slot that matches the member's position in this declaration. Most
 * members form families that take an Int32 lDataId: a base form, an Ex form that adds a value
 * name, and an Ex2 form that adds a key name and a value name. They read or write strings as BSTR,
 * integers as UInt32 and other data as VARIANT. No member sets PreserveSig, so a failing HRESULT
 * surfaces as an exception, and every non-void return is the native [out, retval] parameter.
 */
namespace ZaldaRel {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// ComImport means the runtime never supplies an implementation: instances come only from
    /// casting an existing COM object. Members must also be declared in the native vtable order, so
    /// inserting, removing or reordering any method shifts every later slot and makes calls land on
    /// the wrong native function.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(((short)(4160)))]
    [System.Runtime.InteropServices.GuidAttribute("D7AEF63B-B047-11D2-B896-00104B071DD4")]
    public interface IAISControlData {
        
        /// <summary>
        /// The marshaller copies the returned BSTR into a managed string and frees the native BSTR,
        /// so callers never release anything. This is the base form taking only lDataId, like
        /// GetIntValue, GetSize and GetBinaryValue after it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetStringValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// The UInt32 result keeps native values above 2147483647 positive, e.g. 0xFFFFFFFF reads
        /// as 4294967295; an unchecked cast of that value to int gives -1.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        UInt32 GetIntValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// Being unsigned, a result of 0 minus 1 in unchecked arithmetic wraps to 4294967295, so a
        /// caller doing size arithmetic must guard the zero case.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        UInt32 GetSize([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// UnmanagedType.Struct on an object return means a VARIANT, so the managed type depends on
        /// the VARIANT's vt: a SAFEARRAY of VT_UI1 arrives as byte[] and VT_EMPTY as null.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetBinaryValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// This returns a signed Int32, unlike the UInt32 getters; get_ValueNameAt below takes the
        /// same lDataId plus an Int32 index.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        System.Int32 EnumValueNames([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// This is a get_-prefixed method rather than a C# property because it takes arguments, and
        /// C# allows parameterized properties only as indexers, so every COM property accessor here
        /// is its own method.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_ValueNameAt([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] System.Int32 iIndex);
        
        /// <summary>
        /// It shares DispId 8 with set_AnyValue: to IDispatch they are the get and put accessors of
        /// one property, told apart by invoke flags, while in the vtable they are two consecutive
        /// slots.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object get_AnyValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// pVal becomes a VARIANT built from the managed object's runtime type, e.g. an int becomes
        /// VT_I4 and a string VT_BSTR, so the VARIANT type the native side receives follows the
        /// caller's choice of boxed value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        void set_AnyValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object pVal);
        
        /// <summary>
        /// DispId 9 pairs this with set_AnyValueEx; the Ex form adds a BSTR value name after
        /// lDataId.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object get_AnyValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// The argument order is lDataId, name, then value, the same order used by each Ex setter
        /// in this interface.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        void set_AnyValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object pVal);
        
        /// <summary>
        /// The first parameter is named lMyKey rather than lDataId, as in get_Info; both are plain
        /// Int32, so the name does not change how the call is marshalled.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        UInt32 get_TypeEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lMyKey, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// A null bsValueName is passed as a null BSTR pointer, and an empty string as an allocated
        /// zero-length BSTR, so the native side can tell the two apart.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetStringValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// The result is unsigned like GetIntValue; the Ex suffix adds only the value name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        UInt32 GetIntValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// The return is a VARIANT, like GetBinaryValue, so the result's runtime type should be
        /// checked before casting, since VT_EMPTY arrives as null.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetBinaryValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// It takes no arguments, so its result cannot depend on any lDataId.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        UInt32 CountAvailableKeys();
        
        /// <summary>
        /// Only a get accessor is declared for this property here, so no put slot follows it in
        /// this interface.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_Info([System.Runtime.InteropServices.InAttribute()] System.Int32 lMyKey);
        
        /// <summary>
        /// From here through DeleteValueEx, a base form taking lDataId is paired with an Ex form
        /// that inserts a value name before any value. GetSizeEx sits among the setters because
        /// vtable order, not grouping by purpose, fixes its position.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        void SetStringValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string pVal);
        
        [System.Runtime.InteropServices.DispIdAttribute(18)]
        void SetStringValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bstrVal);
        
        /// <summary>
        /// dwVal is UInt32, so a caller holding a negative int must cast it explicitly, e.g.
        /// unchecked((uint)-1) sends 0xFFFFFFFF.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(19)]
        void SetIntValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] UInt32 dwVal);
        
        [System.Runtime.InteropServices.DispIdAttribute(20)]
        void SetIntValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] UInt32 dwVal);
        
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        UInt32 GetSizeEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// varVal reaches native code as a VARIANT; a managed byte[] is marshalled as a SAFEARRAY
        /// of VT_UI1, matching the byte[] form in which binary VARIANTs come back from the getters.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(22)]
        void SetBinaryValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object varVal);
        
        [System.Runtime.InteropServices.DispIdAttribute(23)]
        void SetBinaryValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object varVal);
        
        /// <summary>
        /// With void and no PreserveSig, the only way a failure reaches managed code is a thrown
        /// COMException or mapped exception, so a caller that wants to ignore a failed delete must
        /// catch it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(24)]
        void DeleteValue([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        [System.Runtime.InteropServices.DispIdAttribute(25)]
        void DeleteValueEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// The Ex2 family takes lDataId, then bsKeyName, then bsValueName. Both names are strings,
        /// so swapping them compiles without complaint and only misbehaves at run time.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(26)]
        UInt32 get_TypeEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        UInt32 GetSizeEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// This is the key-level counterpart of EnumValueNames, with get_KeyNameAt below taking the
        /// same lDataId and an Int32 index.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(28)]
        System.Int32 EnumKeyNames([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId);
        
        /// <summary>
        /// iIndex carries no InAttribute, unlike its neighbours; a by-value Int32 is marshalled in
        /// only either way.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(29)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_KeyNameAt([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, System.Int32 iIndex);
        
        /// <summary>
        /// This adds bsKeyName to EnumValueNames, but get_ValueNameAtEx below takes the key name
        /// last, after the index, not second as the Ex2 members do.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(30)]
        System.Int32 EnumValueNamesEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName);
        
        /// <summary>
        /// It shares DispId 31 with set_ValueNameAtEx, whose extra pVal string comes after the same
        /// three arguments.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(31)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_ValueNameAtEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] System.Int32 iIndex, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName);
        
        [System.Runtime.InteropServices.DispIdAttribute(31)]
        void set_ValueNameAtEx([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] System.Int32 iIndex, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string pVal);
        
        /// <summary>
        /// The three string getters, integer getter and binary getter of the Ex2 family follow the
        /// same lDataId, key name, value name order.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(32)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetStringValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        [System.Runtime.InteropServices.DispIdAttribute(33)]
        UInt32 GetIntValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// The VARIANT result follows the same rules as GetBinaryValue, including null for
        /// VT_EMPTY.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(34)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetBinaryValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// bsKeyName and bsValueName lack InAttribute here and in set_AnyValueEx2, but by-value
        /// strings are still marshalled in only, so native changes are never copied back into the
        /// managed strings.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(35)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object get_AnyValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        [System.Runtime.InteropServices.DispIdAttribute(35)]
        void set_AnyValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object pVal);
        
        /// <summary>
        /// With no MarshalAs, a bool result in a COM interface method is marshalled as a
        /// VARIANT_BOOL.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(39)]
        bool get_IsActiveVFSDrive([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsDrvLetter);
        
        /// <summary>
        /// A null BSTR from native code arrives as a null reference, so the result needs a null
        /// check before use.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(40)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string FindActiveVFSDrive();
        
        /// <summary>
        /// Each of the four out strings is a BSTR the marshaller copies into a managed string and
        /// then frees; a null BSTR becomes null, so every out value needs its own null check
        /// independent of the bool result.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(43)]
        bool get_WMPathInfo([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsPath, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDMSServer, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszShare, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszWindreamPath, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDriveLetter);
        
        /// <summary>
        /// Unlike the void setters, this returns a UInt32 taken from the native [out, retval] slot.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(44)]
        UInt32 CreateKey([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName);
        
        /// <summary>
        /// The Ex2 setter order is lDataId, key name, value name, then the value, extending the Ex
        /// order with one leading name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(45)]
        void SetIntValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] UInt32 dwVal);
        
        [System.Runtime.InteropServices.DispIdAttribute(47)]
        void DeleteValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName);
        
        /// <summary>
        /// bstrVal comes last, after both names, like dwVal in SetIntValueEx2.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(48)]
        void SetStringValueEx2([System.Runtime.InteropServices.InAttribute()] System.Int32 lDataId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsKeyName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsValueName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bstrVal);
        
        /// <summary>
        /// It takes bsPath and an Int32 lFlags and returns one BSTR, where get_WMPathInfo hands
        /// back four strings through out parameters.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(49)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetWMPathInfoEx([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsPath, [System.Runtime.InteropServices.InAttribute()] System.Int32 lFlags);
        
        /// <summary>
        /// It has the same four out strings as get_WMPathInfo plus an out bool pActive, marshalled
        /// like the bool results; the returned bool and pActive are separate values.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(50)]
        bool get_WMPathInfo2([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsPath, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDMSServer, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszShare, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszWindreamPath, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] out string bszDriveLetter, out bool pActive);
        
        /// <summary>
        /// The result is unsigned, so comparisons against signed int constants go through long
        /// promotion, and a constant such as -1 never matches.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(51)]
        UInt32 get_VFSDriverType([System.Runtime.InteropServices.InAttribute()] System.Int32 lFlags);
        
        /// <summary>
        /// It takes six inputs in a fixed order: path, Int32 flags, then four BSTR strings. Because
        /// the last four share one type, naming arguments at the call site guards against a silent
        /// swap.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(52)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetFSPathFrom([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsPath, [System.Runtime.InteropServices.InAttribute()] System.Int32 lFlags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsAlias, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsShare, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsDriveLetter, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string bsDMSServer);
    }
}
