// Interop types that IndexClass, FieldCompositeClass and the event provider name and no part holds,
// declared from their uses. The COM control itself (the registered, licensed OCX) is not here.
namespace INDEXLib
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of the control: same IID as _DIndex; `new Index()` creates an IndexClass.
    /// </summary>
    [ComImport, Guid("B3752154-89BD-11D2-B1DD-00104B06A13D"), CoClass(typeof(IndexClass))]
    public interface Index : _DIndex, _DIndexEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of one field: same IID as IFieldComposite.
    /// </summary>
    [ComImport, Guid("6ECF47E6-9011-11D2-B1E4-00104B06A13D"), CoClass(typeof(FieldCompositeClass))]
    public interface FieldComposite : IFieldComposite
    {
    }

    /// <summary>
    /// Event side of the control, served by _DIndexEvents_EventProvider through its add_/remove_
    /// methods (IndexClass declares no events).
    /// </summary>
    [ComEventInterface(typeof(_DIndexEvents), typeof(_DIndexEvents_EventProvider)), ComVisible(false)]
    public interface _DIndexEvents_Event
    {
    }
}
