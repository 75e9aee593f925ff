/*
 * Bridges a COM object's outgoing event interface to .NET delegates for five events: TypeChanged,
 * FieldValueChanged, TypeSelected, TabPageSelected and ShowNLSDialog. The constructor only stores
 * the object as a connection point container, and the first add_ call runs Init, which looks up
 * the connection point and creates the helper list. Each add_ call creates a
 * _DIndexEvents_SinkHelper, advises it on the connection point and keeps it with its cookie. Each
 * remove_ call finds the first helper holding an equal delegate and unadvises it, and when that
 * was the last helper it releases the connection point so the next add_ starts over. Every add_
 * and remove_ method locks on the instance, so the three fields are only changed under that lock.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Security;
namespace INDEXLib
{

    sealed internal partial class _DIndexEvents_EventProvider :
         _DIndexEvents_Event, IDisposable
    {
        /// <summary>
        /// Set once by the constructor and used by Init each time the connection point has to be
        /// looked up again.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per successful add_ call, in the order they were added. It is null
        /// before the first add_ and again after the last helper is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null until the first add_ and again after the last remove_; add_ uses null as the signal
        /// to call Init.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Called only from add_ methods while the lock is held and m_ConnectionPoint is null, so
        /// replacing the helper list here never discards live helpers. If FindConnectionPoint
        /// throws, both fields keep their old values.
        /// </summary>
        private void Init()
        {
            IConnectionPoint pCP = null;
            // Identifier of the outgoing event interface passed to FindConnectionPoint; it is
            // taken as given.
            Guid tmp = new Guid(new byte[] { 0x55, 0x21, 0x75, 0xb3, 0xbd, 0x89, 0xd2, 0x11, 0xb1, 0xdd, 0, 0x10, 0x4b, 0x6, 0xa1, 0x3d });
            m_ConnectionPointContainer.FindConnectionPoint(ref tmp, out pCP);
            m_ConnectionPoint = pCP;
            // A fresh list is created together with the connection point, keeping the two fields
            // either both set or both null.
            m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Subscribing the same delegate twice makes two helpers and two separate COM connections,
        /// each with its own cookie.
        /// </summary>
        public void add_TypeChanged(_DIndexEvents_TypeChangedEventHandler TypeChangedDelegate)
        {
            lock (this)
            {
                // Looks up the connection point lazily, so a provider with no subscribers never
                // holds one.
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                // Each helper carries exactly one delegate; its other delegate fields stay null,
                // which is why the remove_ methods check for null before calling Equals.
                _DIndexEvents_SinkHelper TypeChangedSinkHelper = new _DIndexEvents_SinkHelper();
                int cookie = 0;
                // Advise runs before the helper is added to the list, so if it throws, the list is
                // left unchanged.
                m_ConnectionPoint.Advise(TypeChangedSinkHelper, out cookie);
                // The cookie is kept so that remove_ can pass it to Unadvise for this helper's
                // connection.
                TypeChangedSinkHelper.m_dwCookie = cookie;
                TypeChangedSinkHelper.m_TypeChangedDelegate = TypeChangedDelegate;
                m_aEventSinkHelpers.Add(TypeChangedSinkHelper);
            }
        }

        /// <summary>
        /// Delegate Equals compares target and method, so a newly created delegate for the same
        /// method on the same object removes the subscription. A delegate that was never added is
        /// ignored.
        /// </summary>
        public void remove_TypeChanged(_DIndexEvents_TypeChangedEventHandler TypeChangedDelegate)
        {
            lock (this)
            {
                // Null when nothing was ever added or everything was already removed; in both
                // cases there is nothing to unadvise.
                if (m_aEventSinkHelpers == null)
                {
                    return;
                }
                // n is the count before removal, so n == 1 below means the list is now empty.
                int n = m_aEventSinkHelpers.Count;
                for (int i = 0; i < n; i++)
                {
                    _DIndexEvents_SinkHelper eventSink = (_DIndexEvents_SinkHelper)m_aEventSinkHelpers[i];
                    // Only helpers created by add_TypeChanged have this field set, so helpers for
                    // the other events are skipped.
                    if (eventSink.m_TypeChangedDelegate != null && eventSink.m_TypeChangedDelegate.Equals(TypeChangedDelegate))
                    {
                        // The helper is dropped from the list before Unadvise; if Unadvise throws,
                        // it is no longer tracked.
                        m_aEventSinkHelpers.RemoveAt(i);
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                        // Example: after two add_ calls the count is 2, so removing one leaves the
                        // connection point in place; removing the second sees n == 1, releases the
                        // connection point and nulls both fields, so the next add_ calls Init
                        // again.
                        if (n == 1)
                        {
                            Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                        }
                        // Stops at the first match, so a delegate subscribed twice needs two
                        // remove_ calls.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as add_TypeChanged, storing the delegate in the helper's FieldValueChanged
        /// slot.
        /// </summary>
        public void add_FieldValueChanged(_DIndexEvents_FieldValueChangedEventHandler FieldValueChangedDelegate)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                _DIndexEvents_SinkHelper FieldValueChangedSinkHelper = new _DIndexEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(FieldValueChangedSinkHelper, out cookie);
                FieldValueChangedSinkHelper.m_dwCookie = cookie;
                FieldValueChangedSinkHelper.m_FieldValueChangedDelegate = FieldValueChangedDelegate;
                m_aEventSinkHelpers.Add(FieldValueChangedSinkHelper);
            }
        }

        /// <summary>
        /// Same steps as remove_TypeChanged, matching only helpers whose FieldValueChanged delegate
        /// is set.
        /// </summary>
        public void remove_FieldValueChanged(_DIndexEvents_FieldValueChangedEventHandler FieldValueChangedDelegate)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers == null)
                {
                    return;
                }
                int n = m_aEventSinkHelpers.Count;
                for (int i = 0; i < n; i++)
                {
                    _DIndexEvents_SinkHelper eventSink = (_DIndexEvents_SinkHelper)m_aEventSinkHelpers[i];
                    if (eventSink.m_FieldValueChangedDelegate != null && eventSink.m_FieldValueChangedDelegate.Equals(FieldValueChangedDelegate))
                    {
                        m_aEventSinkHelpers.RemoveAt(i);
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                        if (n == 1)
                        {
                            Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as add_TypeChanged, storing the delegate in the helper's TypeSelected slot.
        /// </summary>
        public void add_TypeSelected(_DIndexEvents_TypeSelectedEventHandler TypeSelectedDelegate)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                _DIndexEvents_SinkHelper TypeSelectedSinkHelper = new _DIndexEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(TypeSelectedSinkHelper, out cookie);
                TypeSelectedSinkHelper.m_dwCookie = cookie;
                TypeSelectedSinkHelper.m_TypeSelectedDelegate = TypeSelectedDelegate;
                m_aEventSinkHelpers.Add(TypeSelectedSinkHelper);
            }
        }

        /// <summary>
        /// Same steps as remove_TypeChanged, matching only helpers whose TypeSelected delegate is
        /// set.
        /// </summary>
        public void remove_TypeSelected(_DIndexEvents_TypeSelectedEventHandler TypeSelectedDelegate)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers == null)
                {
                    return;
                }
                int n = m_aEventSinkHelpers.Count;
                for (int i = 0; i < n; i++)
                {
                    _DIndexEvents_SinkHelper eventSink = (_DIndexEvents_SinkHelper)m_aEventSinkHelpers[i];
                    if (eventSink.m_TypeSelectedDelegate != null && eventSink.m_TypeSelectedDelegate.Equals(TypeSelectedDelegate))
                    {
                        m_aEventSinkHelpers.RemoveAt(i);
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                        if (n == 1)
                        {
                            Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as add_TypeChanged, storing the delegate in the helper's TabPageSelected
        /// slot.
        /// </summary>
        public void add_TabPageSelected(_DIndexEvents_TabPageSelectedEventHandler TabPageSelectedDelegate)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                _DIndexEvents_SinkHelper TabPageSelectedSinkHelper = new _DIndexEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(TabPageSelectedSinkHelper, out cookie);
                TabPageSelectedSinkHelper.m_dwCookie = cookie;
                TabPageSelectedSinkHelper.m_TabPageSelectedDelegate = TabPageSelectedDelegate;
                m_aEventSinkHelpers.Add(TabPageSelectedSinkHelper);
            }
        }

        /// <summary>
        /// Same steps as remove_TypeChanged, matching only helpers whose TabPageSelected delegate
        /// is set.
        /// </summary>
        public void remove_TabPageSelected(_DIndexEvents_TabPageSelectedEventHandler TabPageSelectedDelegate)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers == null)
                {
                    return;
                }
                int n = m_aEventSinkHelpers.Count;
                for (int i = 0; i < n; i++)
                {
                    _DIndexEvents_SinkHelper eventSink = (_DIndexEvents_SinkHelper)m_aEventSinkHelpers[i];
                    if (eventSink.m_TabPageSelectedDelegate != null && eventSink.m_TabPageSelectedDelegate.Equals(TabPageSelectedDelegate))
                    {
                        m_aEventSinkHelpers.RemoveAt(i);
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                        if (n == 1)
                        {
                            Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as add_TypeChanged, storing the delegate in the helper's ShowNLSDialog slot.
        /// </summary>
        public void add_ShowNLSDialog(_DIndexEvents_ShowNLSDialogEventHandler ShowNLSDialogDelegate)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                _DIndexEvents_SinkHelper ShowNLSDialogSinkHelper = new _DIndexEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(ShowNLSDialogSinkHelper, out cookie);
                ShowNLSDialogSinkHelper.m_dwCookie = cookie;
                ShowNLSDialogSinkHelper.m_ShowNLSDialogDelegate = ShowNLSDialogDelegate;
                m_aEventSinkHelpers.Add(ShowNLSDialogSinkHelper);
            }
        }

        /// <summary>
        /// Same steps as remove_TypeChanged, matching only helpers whose ShowNLSDialog delegate is
        /// set.
        /// </summary>
        public void remove_ShowNLSDialog(_DIndexEvents_ShowNLSDialogEventHandler ShowNLSDialogDelegate)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers == null)
                {
                    return;
                }
                int n = m_aEventSinkHelpers.Count;
                for (int i = 0; i < n; i++)
                {
                    _DIndexEvents_SinkHelper eventSink = (_DIndexEvents_SinkHelper)m_aEventSinkHelpers[i];
                    if (eventSink.m_ShowNLSDialogDelegate != null && eventSink.m_ShowNLSDialogDelegate.Equals(ShowNLSDialogDelegate))
                    {
                        m_aEventSinkHelpers.RemoveAt(i);
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                        if (n == 1)
                        {
                            Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// The cast throws InvalidCastException if the object does not implement
        /// IConnectionPointContainer. No COM call is made until the first add_.
        /// </summary>
        public _DIndexEvents_EventProvider(Object connectionPointContainerObject)
        {
            m_ConnectionPointContainer = (IConnectionPointContainer)connectionPointContainerObject;
        }

        /// <summary>
        /// Unlike the add_ and remove_ methods, Dispose does not lock on the instance itself before
        /// calling UnadviseAll.
        /// </summary>
        public void Dispose()// IDisposable
        {
            UnadviseAll();
            // Finalization is suppressed after UnadviseAll has run, so the cleanup does not run again
            // from the finalizer thread.
            GC.SuppressFinalize(this);
        }
    }


}
