/*
 * Declares managed bindings for a licensed, creatable COM control. IndexClass is the coclass that
 * managed code instantiates, _DIndex is its IDispatch interface with the same members under the
 * same DispIds, and _DIndexEvents is the outgoing interface the control calls to raise
 * notifications. Every member is extern with InternalCall, so no body runs in managed code; the
 * runtime forwards each call to the COM object by DispId. Arguments cross as IDispatch pointers,
 * BSTR strings or VARIANTs, as each MarshalAs states. The five delegates have the parameter lists
 * of the five _DIndexEvents methods and serve as managed handler types for those notifications.
 */
namespace INDEXLib
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComImport with this Guid makes "new IndexClass()" create the COM object by that CLSID rather
    /// than allocate a managed one, and FLicensed marks a class whose creation can require a
    /// license from its class factory. ClassInterfaceType.None generates no class interface, so the
    /// implemented interfaces are the only COM surface. ComSourceInterfaces takes interface names,
    /// each ended by a null character, with an extra null ending the list; here it names only
    /// _DIndexEvents.
    /// </summary>
    [ComImport, ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("INDEXLib._DIndexEvents\0\0"), Guid("B3752156-89BD-11D2-B1DD-00104B06A13D"), TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FLicensed | TypeLibTypeFlags.FControl)]
    public class IndexClass : _DIndex, Index, _DIndexEvents_Event
    {
        /// <summary>
        /// The DispId, not the method name, picks the member invoked on the control. It matches the
        /// value on the same _DIndex member, so a call through either type reaches the same member.
        /// The session argument is marshalled as an IDispatch pointer, so it has to be a COM object
        /// or a COM-visible managed object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(11)]
        public virtual extern int SetSession([MarshalAs(UnmanagedType.IDispatch)] object ldispSession);
        /// <summary>
        /// The int result is whatever the control returns; its values are not interpreted on the
        /// managed side.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(12)]
        public virtual extern int SetPDObject([MarshalAs(UnmanagedType.IDispatch)] object ldispPDObject);
        /// <summary>
        /// WriteToPDObject takes no argument, so it can only act on state already held inside the
        /// control.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(13)]
        public virtual extern int WriteToPDObject();
        /// <summary>
        /// The name goes over as a BSTR and the field comes back as an IDispatch-based object, so
        /// callers reach its members by late binding or by casting to a matching interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(14)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetFieldNamed([MarshalAs(UnmanagedType.BStr)] string fieldName);
        /// <summary>
        /// GetSearch returns only an int; the search object travels in the IDispatch argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(15)]
        public virtual extern int GetSearch([MarshalAs(UnmanagedType.IDispatch)] object lpdispSearch);
        /// <summary>
        /// LoadSearch and SaveSearch pass the file name as a BSTR exactly as given; nothing on the
        /// managed side checks the path.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x10)]
        public virtual extern int LoadSearch([MarshalAs(UnmanagedType.BStr)] string fileName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x11)]
        public virtual extern int SaveSearch([MarshalAs(UnmanagedType.BStr)] string fileName);
        /// <summary>
        /// ClearSearch and Refresh take no arguments and return the control's int result.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x12)]
        public virtual extern int ClearSearch();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x13)]
        public virtual extern int Refresh();
        /// <summary>
        /// GetPDObject is the only member of this class declared without PreserveSig and with a
        /// void result, and it takes its object as an IDispatch argument rather than returning one.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(20)]
        public virtual extern void GetPDObject([MarshalAs(UnmanagedType.IDispatch)] object ldispPDObject);
        /// <summary>
        /// UnmanagedType.Struct on an object parameter marshals it as a VARIANT, so the caller can
        /// pass any value convertible to one, for example an int (VT_I4) or a string (VT_BSTR);
        /// which kinds are accepted is up to the control.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x15)]
        public virtual extern int SelectObjectType([MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x16)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetSelectedObjectType();
        /// <summary>
        /// The selected type is also available by name as a BSTR and by ID as an int, beside
        /// GetSelectedObjectType, which returns it as an IDispatch object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x17)][return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectedObjectTypeName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x18)]
        public virtual extern int GetSelectedObjectTypeID();
        /// <summary>
        /// GetTabPageCount and GetTabPageByIndex form a count-and-index pair, as do GetFieldCount
        /// and GetFieldByIndex; the valid index range is set by the control.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x19)]
        public virtual extern int GetTabPageCount();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1a)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetTabPageByIndex(int lIndex);
        /// <summary>
        /// Like SelectObjectType, SelectTabPage takes a VARIANT, so one method can receive
        /// different kinds of value.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1b)]
        public virtual extern int SelectTabPage([MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1c)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetSelectedTabPage();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1d)]
        public virtual extern int GetSelectedTabPageIndex();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(30)][return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectedTabPageCaption();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1f)][return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectedTabPageName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x20)]
        public virtual extern int GetFieldCount();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x21)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetFieldByIndex(int lIndex);
        /// <summary>
        /// The window handle comes back as a 32-bit int.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x22)]
        public virtual extern int GetWindowHandle();
        /// <summary>
        /// SetContextValue takes a BSTR key and a VARIANT value and returns a VARIANT. The returned
        /// VARIANT is converted to a managed object, which is null when the VARIANT is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x23)][return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object SetContextValue([MarshalAs(UnmanagedType.BStr)] string szKey, [MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x24)][return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object GetContextValue([MarshalAs(UnmanagedType.BStr)] string szKey);
        /// <summary>
        /// GetFieldByID looks a field up by int ID, a third route beside lookup by name and by
        /// index.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x25)][return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetFieldByID(int lID);
        /// <summary>
        /// The settings and server-name setters return void, and their getters return the value
        /// directly, so each pair works like a property exposed as two methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x27)]
        public virtual extern void SetSettingFlag(int lnewVal);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(40)]
        public virtual extern int GetExSettings();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x29)]
        public virtual extern void SetExSettings(int lnewVar);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2a)][return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetServerName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2b)]
        public virtual extern void SetServerName([MarshalAs(UnmanagedType.BStr)] string szVal);
        /// <summary>
        /// GetSearchChunks returns a single BSTR whose layout is defined by the control.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2c)][return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSearchChunks();
    }

    /// <summary>
    /// FHidden keeps this interface out of type browsers. InterfaceIsIDispatch makes every call go
    /// through IDispatch::Invoke with the DispId, so the order of members here sets no vtable
    /// layout.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("B3752154-89BD-11D2-B1DD-00104B06A13D")]
    public interface _DIndex
    {
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(11)]
        int SetSession([MarshalAs(UnmanagedType.IDispatch)] object ldispSession);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(12)]
        int SetPDObject([MarshalAs(UnmanagedType.IDispatch)] object ldispPDObject);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(13)]
        int WriteToPDObject();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(14)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetFieldNamed([MarshalAs(UnmanagedType.BStr)] string fieldName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(15)]
        int GetSearch([MarshalAs(UnmanagedType.IDispatch)] object lpdispSearch);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x10)]
        int LoadSearch([MarshalAs(UnmanagedType.BStr)] string fileName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x11)]
        int SaveSearch([MarshalAs(UnmanagedType.BStr)] string fileName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x12)]
        int ClearSearch();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x13)]
        int Refresh();
        /// <summary>
        /// GetPDObject keeps the same void, non-PreserveSig declaration as in IndexClass, so both
        /// types agree on its signature.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(20)]
        void GetPDObject([MarshalAs(UnmanagedType.IDispatch)] object ldispPDObject);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x15)]
        int SelectObjectType([MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x16)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetSelectedObjectType();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x17)][return: MarshalAs(UnmanagedType.BStr)]
        string GetSelectedObjectTypeName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x18)]
        int GetSelectedObjectTypeID();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x19)]
        int GetTabPageCount();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1a)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetTabPageByIndex(int lIndex);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1b)]
        int SelectTabPage([MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1c)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetSelectedTabPage();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1d)]
        int GetSelectedTabPageIndex();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(30)][return: MarshalAs(UnmanagedType.BStr)]
        string GetSelectedTabPageCaption();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x1f)][return: MarshalAs(UnmanagedType.BStr)]
        string GetSelectedTabPageName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x20)]
        int GetFieldCount();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x21)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetFieldByIndex(int lIndex);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x22)]
        int GetWindowHandle();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x23)][return: MarshalAs(UnmanagedType.Struct)]
        object SetContextValue([MarshalAs(UnmanagedType.BStr)] string szKey, [MarshalAs(UnmanagedType.Struct)] object varValue);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x24)][return: MarshalAs(UnmanagedType.Struct)]
        object GetContextValue([MarshalAs(UnmanagedType.BStr)] string szKey);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x25)][return: MarshalAs(UnmanagedType.IDispatch)]
        object GetFieldByID(int lID);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x27)]
        void SetSettingFlag(int lnewVal);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(40)]
        int GetExSettings();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x29)]
        void SetExSettings(int lnewVar);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2a)][return: MarshalAs(UnmanagedType.BStr)]
        string GetServerName();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2b)]
        void SetServerName([MarshalAs(UnmanagedType.BStr)] string szVal);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(0x2c)][return: MarshalAs(UnmanagedType.BStr)]
        string GetSearchChunks();
    }

    /// <summary>
    /// The control calls these methods on a connected sink, so managed code receives them rather
    /// than calling them. DispIds 1 to 5 identify each notification in the Invoke calls the control
    /// makes.
    /// </summary>
    [ComImport, Guid("B3752155-89BD-11D2-B1DD-00104B06A13D"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _DIndexEvents
    {
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(1)]
        void TypeChanged();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(2)]
        void FieldValueChanged();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(3)]
        void TypeSelected();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(4)]
        void TabPageSelected();
        /// <summary>
        /// ShowNLSDialog is the only notification with a parameter, an int field ID of the same
        /// type GetFieldByID takes.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(5)]
        void ShowNLSDialog(int lFieldID);
    }

    /// <summary>
    /// ComVisible(false) keeps these delegates out of COM. Each one has the parameter list of the
    /// _DIndexEvents method whose name ends its own, so a managed handler receives the same
    /// arguments the control sends.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DIndexEvents_FieldValueChangedEventHandler();

    /// <summary>
    /// lFieldID carries the int the control passes to ShowNLSDialog.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DIndexEvents_ShowNLSDialogEventHandler(int lFieldID);

    [ComVisible(false)]
    public delegate void _DIndexEvents_TabPageSelectedEventHandler();

    [ComVisible(false)]
    public delegate void _DIndexEvents_TypeChangedEventHandler();

    [ComVisible(false)]
    public delegate void _DIndexEvents_TypeSelectedEventHandler();
}
