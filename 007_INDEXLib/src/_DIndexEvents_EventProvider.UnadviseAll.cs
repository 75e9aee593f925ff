using System;
using System.Runtime.InteropServices;
namespace INDEXLib
{
    /// <summary>
    /// The other half of the event provider: on Dispose or finalization every connection still
    /// advised is unadvised and the connection point released.
    /// </summary>
    sealed internal partial class _DIndexEvents_EventProvider
    {
        ~_DIndexEvents_EventProvider()
        {
            UnadviseAll();
        }

        private void UnadviseAll()
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    return;
                }
                try
                {
                    foreach (_DIndexEvents_SinkHelper eventSink in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                }
                catch (Exception)
                {
                }
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
            }
        }
    }
}
