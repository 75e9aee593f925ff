/*
 * Exposes a native field object to managed code as a class whose methods all run on the native
 * side. Creating an instance activates the native component by the class GUID, and each call goes
 * through the COM interface with strings as BSTRs, variant values as VARIANTs and sub-objects as
 * IDispatch wrappers. The getters fall into groups for the field's value, its view, type
 * attribute, attribute and choice list, which the native object keeps as its own shared state.
 * Because every method preserves its signature, status codes come back as plain ints and are never
 * raised as exceptions.
 */
namespace INDEXLib
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Constructing this type with new asks COM to create the object registered under the GUID
    /// below, so an unregistered component fails at construction with a COMException. With no class
    /// interface generated, the only members callers can reach are those of the two implemented
    /// interfaces.
    /// </summary>
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("6ECF47E8-9011-11D2-B1E4-00104B06A13D")]
    [ClassInterface(ClassInterfaceType.None)]
    public class FieldCompositeClass : IFieldComposite, FieldComposite
    {
        
        /// <summary>
        /// Dispatch ids let late-bound callers invoke each method by number. The returned BSTR is
        /// converted to a managed string and its native buffer is freed by the marshaler.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetFieldName();
        
        /// <summary>
        /// Returns the value as text; GetFieldVariableValue returns the same field's value as a
        /// VARIANT instead.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetFieldValue();
        
        /// <summary>
        /// The returned int is the native status code, passed through unchanged because PreserveSig
        /// keeps failures from becoming exceptions, so the caller must check it. A null string goes
        /// across as a null BSTR.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetFieldValue([MarshalAs(UnmanagedType.BStr)] string text);
        
        /// <summary>
        /// Also passes its text as a BSTR and returns an unconverted native status, like
        /// SetFieldValue, but goes to a separate native entry point with dispatch id 4.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int AddFieldValue([MarshalAs(UnmanagedType.BStr)] string text);
        
        /// <summary>
        /// Gives no result beyond the native status code, which the caller has to inspect itself.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int ClearField();
        
        /// <summary>
        /// The flag comes back as a 32-bit int, not a bool, so no true or false conversion happens
        /// in managed code.
        /// </summary>
        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetDisabled();
        
        /// <summary>
        /// The argument is marshaled as a 32-bit int with no conversion to a Windows BOOL or a
        /// VARIANT_BOOL, and the int returned is the native status.
        /// </summary>
        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetDisabled(int bValue);
        
        [DispId(8)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetHidden();
        
        [DispId(9)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetHidden(int bValue);
        
        /// <summary>
        /// The handle arrives as a 32-bit int exactly as the native method returns it.
        /// </summary>
        [DispId(10)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetWindowHandle();
        
        [DispId(11)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetFocus();
        
        /// <summary>
        /// The result is a managed wrapper around the object's IDispatch pointer, usable only
        /// through late binding. The GetViewInfo getters below each return one value directly, so a
        /// caller does not need to hold this wrapper to read them.
        /// </summary>
        [DispId(12)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetViewInfo();
        
        /// <summary>
        /// Each view getter from here to GetViewInfoTabPageIndex maps to its own dispatch id and
        /// returns an int or a BSTR unconverted.
        /// </summary>
        [DispId(13)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoClass();
        
        [DispId(14)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoPosX();
        
        [DispId(15)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoPosY();
        
        [DispId(16)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoSizeX();
        
        [DispId(17)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoSizeY();
        
        [DispId(18)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoStyle();
        
        [DispId(19)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoExStyle();
        
        [DispId(20)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoTabOrder();
        
        [DispId(21)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoEvents();
        
        /// <summary>
        /// The script text arrives as a BSTR, converted to a managed string by the marshaler.
        /// </summary>
        [DispId(22)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetViewInfoScript();
        
        [DispId(23)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetViewInfoPaneName();
        
        [DispId(24)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetViewInfoCaption();
        
        [DispId(25)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetViewInfoTabPageIndex();
        
        /// <summary>
        /// Like GetViewInfo, this hands back an IDispatch wrapper, and the getters that follow
        /// return its individual values as separate calls.
        /// </summary>
        [DispId(26)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetTypeAttribute();
        
        [DispId(27)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetTypeAttributeDefaultValue();
        
        [DispId(28)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetTypeAttributeWriteOnce();
        
        [DispId(29)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetTypeAttributeReadOnly();
        
        [DispId(30)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetTypeAttributeMustfield();
        
        /// <summary>
        /// Returns another late-bound IDispatch wrapper, read through the individual GetAttribute
        /// getters that follow.
        /// </summary>
        [DispId(31)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetAttribute();
        
        [DispId(32)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAttributeName();
        
        [DispId(33)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAttributeColumnName();
        
        [DispId(34)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetAttributeTextLimit();
        
        [DispId(35)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetAttributePDType();
        
        /// <summary>
        /// The choice list is returned as an IDispatch wrapper, and the getters after it return its
        /// name, its count and single items.
        /// </summary>
        [DispId(36)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetChoiceList();
        
        [DispId(37)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetChoiceListName();
        
        /// <summary>
        /// The count comes straight from the native object; no managed code caches it, so it can
        /// change after AddChoiceListItem, AddChoiceList or RemoveChoiceList.
        /// </summary>
        [DispId(38)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetChoiceListCount();
        
        /// <summary>
        /// No range check happens in managed code: the index goes straight to the native object,
        /// which decides what any value outside its list returns.
        /// </summary>
        [DispId(39)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetChoiceListItem(int lIndex);
        
        [DispId(40)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetFieldDescription();
        
        [DispId(41)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetFieldCaption();
        
        [DispId(42)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetFieldCaption([MarshalAs(UnmanagedType.BStr)] string szCaption);
        
        /// <summary>
        /// The Is methods return ints from the native side rather than bools, so callers compare
        /// the value themselves.
        /// </summary>
        [DispId(43)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldEditable();
        
        [DispId(44)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldEmpty();
        
        [DispId(45)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldEmptyMustfield();
        
        [DispId(46)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldCaptionEditable();
        
        [DispId(47)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldChildOfSelectedTabPage();
        
        [DispId(48)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int IsFieldMultiselect();
        
        /// <summary>
        /// Marshaled as a VARIANT, so the managed result may be a string, number, date or null
        /// depending on what the native side stores.
        /// </summary>
        [DispId(49)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object GetFieldVariableValue();
        
        /// <summary>
        /// The object is packed into a VARIANT before the call, so only types the marshaler can
        /// place in a VARIANT can be passed.
        /// </summary>
        [DispId(50)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetFieldVariableValue([MarshalAs(UnmanagedType.Struct)] object varValue);
        
        /// <summary>
        /// Returns the type attribute's default as a VARIANT, next to GetTypeAttributeDefaultValue,
        /// which gives it as text.
        /// </summary>
        [DispId(51)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object GetTypeAttributeDefaultVariantValue();
        
        /// <summary>
        /// Adds a single BSTR item, whereas AddChoiceList takes a whole VARIANT; both return a
        /// native status.
        /// </summary>
        [DispId(52)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int AddChoiceListItem([MarshalAs(UnmanagedType.BStr)] string text);
        
        /// <summary>
        /// The argument is packed into a VARIANT; which contents the native side accepts is decided
        /// there.
        /// </summary>
        [DispId(53)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int AddChoiceList([MarshalAs(UnmanagedType.Struct)] object varChoiceList);
        
        /// <summary>
        /// Returns only the native status code, with no exception on failure.
        /// </summary>
        [DispId(54)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int RemoveChoiceList();
        
        /// <summary>
        /// The translated caption is a separate native value from the one behind GetFieldCaption,
        /// with its own getter and setter.
        /// </summary>
        [DispId(55)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetTranslatedFieldCaption();
        
        [DispId(56)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int SetTranslatedFieldCaption([MarshalAs(UnmanagedType.BStr)] string szTranslatedCaption);
        
        /// <summary>
        /// The selected value arrives as a BSTR converted to a managed string.
        /// </summary>
        [DispId(57)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetFieldSelectedValue();
        
        /// <summary>
        /// This method has dispatch id 60 rather than 58, so late-bound callers must call it by the
        /// id as written.
        /// </summary>
        [DispId(60)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int GetRealTabPageIndex();
    }
}
