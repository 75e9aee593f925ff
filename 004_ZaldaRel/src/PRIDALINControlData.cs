// Interop types that PRIDALINControlDataClass, the sink helper and the event provider name and no
// part holds, declared from their uses. The COM server itself is not here.
namespace ZaldaRel {
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface: same IID as IAISControlData; `new PRIDALINControlData()` creates the class.
    /// </summary>
    [ComImport, Guid("D7AEF63B-B047-11D2-B896-00104B071DD4"), CoClass(typeof(PRIDALINControlDataClass))]
    public interface PRIDALINControlData : IAISControlData, _IAISControlDataEvents_Event {
    }

    /// <summary>
    /// Outgoing event interface of the component (IID used by the event provider's Init); the files
    /// handle no event of it.
    /// </summary>
    [ComImport, Guid("D7AEF63D-B047-11D2-B896-00104B071DD4"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _IAISControlDataEvents {
    }

    [ComEventInterface(typeof(_IAISControlDataEvents), typeof(_IAISControlDataEvents_EventProvider)), ComVisible(false)]
    public interface _IAISControlDataEvents_Event {
    }

    /// <summary>
    /// The other half of the event provider: on Dispose or finalization every connection still
    /// advised is unadvised and the connection point released.
    /// </summary>
    internal sealed partial class _IAISControlDataEvents_EventProvider {
        ~_IAISControlDataEvents_EventProvider() {
            this.UnadviseAll();
        }

        private void UnadviseAll() {
            lock (this) {
                if (this.m_ConnectionPoint == null) {
                    return;
                }
                try {
                    foreach (_IAISControlDataEvents_SinkHelper eventSink in this.m_aEventSinkHelpers) {
                        this.m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                } catch (System.Exception) {
                }
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }
}
