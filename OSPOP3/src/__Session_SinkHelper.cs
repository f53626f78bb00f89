/*
 * Bridges COM connection-point events from a session object to .NET delegates. Each time a handler
 * is added for one of five events, the provider creates a fresh sink object that holds just that
 * delegate, advises it on the session's connection point and keeps it in a list with its cookie.
 * When the component raises an event on a sink, the sink calls its delegate if one is set.
 * Removing a handler finds the first sink holding an equal delegate, unadvises it by cookie and
 * drops it. The connection point and list are created lazily on the first add and cleared when the
 * last sink goes, all under a lock on the provider.
 */
using System;
using System.Reflection;
using System.Threading;

namespace OSPOP3
{
    /// <summary>
    /// With ClassInterfaceType.None, COM sees only the __Session implementation on this class and
    /// no generated class interface.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class __Session_SinkHelper : __Session
    {
        /// <summary>
        /// Filled by Advise and passed to Unadvise later; it identifies this sink's connection to
        /// the component.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// A sink carries exactly one delegate, set by the add method that created it; the other
        /// four stay null, so each sink forwards only one event kind.
        /// </summary>
        public __Session_StateChangedEventHandler m_StateChangedDelegate;

        public __Session_StatusChangedEventHandler m_StatusChangedDelegate;

        public __Session_ErrorPOP3EventHandler m_ErrorPOP3Delegate;

        public __Session_ClosedEventHandler m_ClosedDelegate;

        public __Session_ConnectedEventHandler m_ConnectedDelegate;

        /// <summary>
        /// Only this assembly creates sinks, one per add call.
        /// </summary>
        internal __Session_SinkHelper()
        {
            m_dwCookie = 0;
            m_StateChangedDelegate = null;
            m_StatusChangedDelegate = null;
            m_ErrorPOP3Delegate = null;
            m_ClosedDelegate = null;
            m_ConnectedDelegate = null;
        }

        /// <summary>
        /// Called by the component. Because SESSION_STATE is passed by ref, a value the handler
        /// assigns to it goes back to the component.
        /// </summary>
        public void StateChanged(ref StateConstants SESSION_STATE)
        {
            // The null check matters because Advise connects the sink before the delegate is
            // assigned, and events on the other four kinds reach this sink too; either way, an
            // event with no delegate is dropped silently.
            if (m_StateChangedDelegate != null)
                m_StateChangedDelegate(ref SESSION_STATE);
        }

        /// <summary>
        /// Both values pass by value, so nothing a handler does flows back to the component.
        /// </summary>
        public void StatusChanged(string Status, StatusTypeConstants StatusType)
        {
            if (m_StatusChangedDelegate != null)
                m_StatusChangedDelegate(Status, StatusType);
        }

        /// <summary>
        /// The handler may replace Description, and the new string returns to the component
        /// through the ref parameter.
        /// </summary>
        public void ErrorPOP3(short Number, ref string Description)
        {
            if (m_ErrorPOP3Delegate != null)
                m_ErrorPOP3Delegate(Number, ref Description);
        }

        /// <summary>
        /// Closed and Connected carry no data and only invoke the delegate if one is set.
        /// </summary>
        public void Closed()
        {
            if (m_ClosedDelegate != null)
                m_ClosedDelegate();
        }

        public void Connected()
        {
            if (m_ConnectedDelegate != null)
                m_ConnectedDelegate();
        }

    }

    internal sealed partial class __Session_EventProvider : __Session_Event, IDisposable
    {
        /// <summary>
        /// Taken from the session object in the constructor and used by Init to look up the
        /// event connection point.
        /// </summary>
        private System.Runtime.InteropServices.UCOMIConnectionPointContainer m_ConnectionPointContainer;

        /// <summary>
        /// One entry per added handler, across all five event kinds. It is null before the first
        /// add and again after the last remove, which the remove methods treat as zero entries.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;

        /// <summary>
        /// Null means not yet looked up; each add method checks it to decide whether Init must run.
        /// </summary>
        private System.Runtime.InteropServices.UCOMIConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Runs inside the caller's lock. The lookup uses the IID of __Session, the interface the
        /// sink class implements, so the connection point will accept sinks of that class on
        /// Advise. The list is created only after the lookup succeeds.
        /// </summary>
        private void Init()
        {
            Guid riid = typeof(__Session).GUID;
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out this.m_ConnectionPoint);
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        /// <summary>
        /// Every call makes a new sink even for a delegate already added, so adding h twice gives
        /// two sinks, two cookies and two calls per event.
        /// </summary>
        public void add_StateChanged(__Session_StateChangedEventHandler h)
        {
            // Locking on the provider instance serializes every add and remove, so the lazy Init
            // and the list changes never interleave.
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __Session_SinkHelper complus_sinkHelper = new __Session_SinkHelper();
                // If Advise throws, the sink is not listed and the finally block still releases
                // the lock.
                this.m_ConnectionPoint.Advise(complus_sinkHelper, out complus_sinkHelper.m_dwCookie);
                complus_sinkHelper.m_StateChangedDelegate = h;
                this.m_aEventSinkHelpers.Add(complus_sinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Only the first sink whose StateChanged delegate equals h is removed. Example: after
        /// adding h twice, one remove leaves one sink and one remove more leaves none.
        /// </summary>
        public void remove_StateChanged(__Session_StateChangedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                // count is taken before any removal, so in the test below a value of 1 means the
                // list is about to become empty.
                int count = this.m_aEventSinkHelpers == null ? 0 : this.m_aEventSinkHelpers.Count;
                int num = 0;
                // With no sinks listed, or no list at all (before the first add, after the last
                // remove), the search is skipped and nothing changes.
                if (num < count)
                {
                    for (; ; )
                    {
                        __Session_SinkHelper complus_sinkHelper =
                            (__Session_SinkHelper)this.m_aEventSinkHelpers[num];
                        // Delegate equality compares target and method, so a new delegate wrapping
                        // the same method on the same object matches one added earlier.
                        if (complus_sinkHelper.m_StateChangedDelegate != null &&
                            complus_sinkHelper.m_StateChangedDelegate.Equals(h))
                        {
                            // Example: list [A for Closed, B for StateChanged]; removing B's
                            // handler skips A at index 0 and removes index 1. count is 2, so the
                            // connection point and list stay.
                            this.m_aEventSinkHelpers.RemoveAt(num);
                            this.m_ConnectionPoint.Unadvise(complus_sinkHelper.m_dwCookie);
                            // The connection point is dropped only when the last sink of any
                            // event kind goes; it is the session itself, a managed object, so
                            // there is no COM reference to release. The next add runs Init again.
                            if (count <= 1)
                            {
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            // Breaking right after RemoveAt keeps the loop from reading past the
                            // now shorter list.
                            break;
                        }
                        num++;
                        // Reaching the end without a match leaves everything unchanged, including
                        // when h was never added.
                        if (num >= count)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Follows add_StateChanged step for step, but stores the delegate in the StatusChanged
        /// field.
        /// </summary>
        public void add_StatusChanged(__Session_StatusChangedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __Session_SinkHelper complus_sinkHelper = new __Session_SinkHelper();
                this.m_ConnectionPoint.Advise(complus_sinkHelper, out complus_sinkHelper.m_dwCookie);
                complus_sinkHelper.m_StatusChangedDelegate = h;
                this.m_aEventSinkHelpers.Add(complus_sinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same rules as remove_StateChanged: the first equal delegate is removed, and the
        /// connection point is dropped only with the last sink.
        /// </summary>
        public void remove_StatusChanged(__Session_StatusChangedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                int count = this.m_aEventSinkHelpers == null ? 0 : this.m_aEventSinkHelpers.Count;
                int num = 0;
                if (num < count)
                {
                    for (; ; )
                    {
                        __Session_SinkHelper complus_sinkHelper =
                            (__Session_SinkHelper)this.m_aEventSinkHelpers[num];
                        if (complus_sinkHelper.m_StatusChangedDelegate != null &&
                            complus_sinkHelper.m_StatusChangedDelegate.Equals(h))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(num);
                            this.m_ConnectionPoint.Unadvise(complus_sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                        num++;
                        if (num >= count)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same steps as the other add methods. The sink's ErrorPOP3 passes Description by ref, so
        /// a value the handler assigns returns to the component.
        /// </summary>
        public void add_ErrorPOP3(__Session_ErrorPOP3EventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __Session_SinkHelper complus_sinkHelper = new __Session_SinkHelper();
                this.m_ConnectionPoint.Advise(complus_sinkHelper, out complus_sinkHelper.m_dwCookie);
                complus_sinkHelper.m_ErrorPOP3Delegate = h;
                this.m_aEventSinkHelpers.Add(complus_sinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Matches only sinks whose ErrorPOP3 delegate is set and equal to h; sinks for other event
        /// kinds are skipped even if they wrap the same method.
        /// </summary>
        public void remove_ErrorPOP3(__Session_ErrorPOP3EventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                int count = this.m_aEventSinkHelpers == null ? 0 : this.m_aEventSinkHelpers.Count;
                int num = 0;
                if (num < count)
                {
                    for (; ; )
                    {
                        __Session_SinkHelper complus_sinkHelper =
                            (__Session_SinkHelper)this.m_aEventSinkHelpers[num];
                        if (complus_sinkHelper.m_ErrorPOP3Delegate != null &&
                            complus_sinkHelper.m_ErrorPOP3Delegate.Equals(h))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(num);
                            this.m_ConnectionPoint.Unadvise(complus_sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                        num++;
                        if (num >= count)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same pattern, with the delegate stored in the Closed field of the new sink.
        /// </summary>
        public void add_Closed(__Session_ClosedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __Session_SinkHelper complus_sinkHelper = new __Session_SinkHelper();
                this.m_ConnectionPoint.Advise(complus_sinkHelper, out complus_sinkHelper.m_dwCookie);
                complus_sinkHelper.m_ClosedDelegate = h;
                this.m_aEventSinkHelpers.Add(complus_sinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Follows the removal pattern above for Closed; when the list had one entry, this empties
        /// it and forces Init again on the next add.
        /// </summary>
        public void remove_Closed(__Session_ClosedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                int count = this.m_aEventSinkHelpers == null ? 0 : this.m_aEventSinkHelpers.Count;
                int num = 0;
                if (num < count)
                {
                    for (; ; )
                    {
                        __Session_SinkHelper complus_sinkHelper =
                            (__Session_SinkHelper)this.m_aEventSinkHelpers[num];
                        if (complus_sinkHelper.m_ClosedDelegate != null &&
                            complus_sinkHelper.m_ClosedDelegate.Equals(h))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(num);
                            this.m_ConnectionPoint.Unadvise(complus_sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                        num++;
                        if (num >= count)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same pattern, with the delegate stored in the Connected field of the new sink.
        /// </summary>
        public void add_Connected(__Session_ConnectedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __Session_SinkHelper complus_sinkHelper = new __Session_SinkHelper();
                this.m_ConnectionPoint.Advise(complus_sinkHelper, out complus_sinkHelper.m_dwCookie);
                complus_sinkHelper.m_ConnectedDelegate = h;
                this.m_aEventSinkHelpers.Add(complus_sinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Follows the removal pattern above for Connected.
        /// </summary>
        public void remove_Connected(__Session_ConnectedEventHandler h)
        {
            Monitor.Enter(this);
            try
            {
                int count = this.m_aEventSinkHelpers == null ? 0 : this.m_aEventSinkHelpers.Count;
                int num = 0;
                if (num < count)
                {
                    for (; ; )
                    {
                        __Session_SinkHelper complus_sinkHelper = (__Session_SinkHelper)this.m_aEventSinkHelpers[num];
                        if (complus_sinkHelper.m_ConnectedDelegate != null && complus_sinkHelper.m_ConnectedDelegate.Equals(h))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(num);
                            this.m_ConnectionPoint.Unadvise(complus_sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                        num++;
                        if (num >= count)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// RCWthis must be the session object. The cast throws InvalidCastException
        /// if it does not implement the connection point container.
        /// </summary>
        public __Session_EventProvider(object RCWthis)
        {
            // No connection-point lookup happens here; it waits for the first add, so a provider
            // that never gets a handler never calls the component.
            this.m_ConnectionPointContainer = (System.Runtime.InteropServices.UCOMIConnectionPointContainer)RCWthis;
        }

        /// <summary>
        /// The connection point and sinks are left as they are here; the list is not walked and
        /// nothing is unadvised.
        /// </summary>
        public void Dispose()
        {
            // Invoke dispatches virtually, so this runs the provider's own finalizer override if
            // it has one and Object's empty one otherwise. SuppressFinalize then stops the garbage
            // collector from running it a second time.
            typeof(object).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
            GC.SuppressFinalize(this);
        }
    }
}
