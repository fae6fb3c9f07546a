/*
 * Bridges COM connection-point events from an outline control to .NET delegates. The provider
 * casts the object it is given to IConnectionPointContainer. On the first handler added, it looks
 * up one connection point and starts a list of sink helpers. Each add_ method Advises a new sink
 * helper that holds one delegate and its cookie. The COM source calls the sink's methods, which
 * forward only to delegates that are set. Each remove_ method Unadvises the first helper holding
 * an equal delegate. Once the list empties it releases the connection point, so a later add runs
 * Init again. Add and remove lock on the provider.
 */
using System.Runtime.InteropServices;
using System;
namespace MSOutl
{
    #region Event Sink Helper
    /// <summary>
    /// Event sink that is registered with the connection point. The provider creates one instance
    /// per added handler and sets just one of its delegate fields, so every other event method on
    /// that instance returns without doing anything.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class OutlineEvents_SinkHelper : MSOutl.OutlineEvents 
    {
        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise for this sink, which remove_ methods pass to
        /// Unadvise. It stays zero until the add_ method stores the Advise result.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Per-event targets. A null field makes the matching sink method a no-op.
        /// </summary>
        public MSOutl.OutlineEvents_ClickEventHandler m_ClickDelegate;
        public MSOutl.OutlineEvents_CollapseEventHandler m_CollapseDelegate;
        public MSOutl.OutlineEvents_DblClickEventHandler m_DblClickDelegate;
        public MSOutl.OutlineEvents_PictureClickEventHandler m_PictureClickDelegate;
        public MSOutl.OutlineEvents_PictureDblClickEventHandler m_PictureDblClickDelegate;
        public MSOutl.OutlineEvents_ExpandEventHandler m_ExpandDelegate;
        public MSOutl.OutlineEvents_KeyDownEventHandler m_KeyDownDelegate;
        public MSOutl.OutlineEvents_KeyPressEventHandler m_KeyPressDelegate;
        public MSOutl.OutlineEvents_KeyUpEventHandler m_KeyUpDelegate;
        public MSOutl.OutlineEvents_MouseDownEventHandler m_MouseDownDelegate;
        public MSOutl.OutlineEvents_MouseMoveEventHandler m_MouseMoveDelegate;
        public MSOutl.OutlineEvents_MouseUpEventHandler m_MouseUpDelegate;
        
        /// <summary>
        /// Each method checks its delegate for null before invoking it, because every registered
        /// helper receives all events from the source but holds only one handler.
        /// </summary>
        public void Click() { if (m_ClickDelegate != null) m_ClickDelegate(); }
        
        /// <summary>
        /// listIndex is passed by ref, so a value the handler writes into it is what the caller of
        /// Collapse sees after the call returns.
        /// </summary>
        public void Collapse(ref short listIndex) { if (m_CollapseDelegate != null) m_CollapseDelegate(ref listIndex); }
        
        public void DblClick() { if (m_DblClickDelegate != null) m_DblClickDelegate(); }
        
        /// <summary>
        /// The same by-ref pass-through applies here: the handler can read and replace listIndex.
        /// </summary>
        public void PictureClick(ref short listIndex) { if (m_PictureClickDelegate != null) m_PictureClickDelegate(ref listIndex); }
        
        public void PictureDblClick(ref short listIndex) { if (m_PictureDblClickDelegate != null) m_PictureDblClickDelegate(ref listIndex); }
        
        /// <summary>
        /// Expand forwards listIndex by ref exactly as Collapse does.
        /// </summary>
        public void Expand(ref short listIndex) { if (m_ExpandDelegate != null) m_ExpandDelegate(ref listIndex); }
        
        /// <summary>
        /// KeyDown and KeyUp take keyCode and shift by value, so handlers cannot change them,
        /// unlike KeyPress.
        /// </summary>
        public void KeyDown(short keyCode, short shift) { if (m_KeyDownDelegate != null) m_KeyDownDelegate(keyCode, shift); }
        
        /// <summary>
        /// keyAscii is by ref: if the handler assigns, for example, 0 to it, the caller of KeyPress
        /// sees 0 instead of the key value it passed in.
        /// </summary>
        public void KeyPress(ref short keyAscii) { if (m_KeyPressDelegate != null) m_KeyPressDelegate(ref keyAscii); }
        
        public void KeyUp(short keyCode, short shift) { if (m_KeyUpDelegate != null) m_KeyUpDelegate(keyCode, shift); }
        
        /// <summary>
        /// Mouse events hand button, shift and the x, y position to the handler unchanged and by
        /// value.
        /// </summary>
        public void MouseDown(short button, short shift, int x, int y) { if (m_MouseDownDelegate != null) m_MouseDownDelegate(button, shift, x, y); }
        
        public void MouseMove(short button, short shift, int x, int y) { if (m_MouseMoveDelegate != null) m_MouseMoveDelegate(button, shift, x, y); }
        
        public void MouseUp(short button, short shift, int x, int y) { if (m_MouseUpDelegate != null) m_MouseUpDelegate(button, shift, x, y); }
        

		#region Constructor
		/// <summary>
		/// Internal, so only code in this assembly can create sinks. The instance starts with
		/// cookie zero and every delegate null; an add_ method fills in the cookie after Advise and
		/// then one delegate.
		/// </summary>
		internal OutlineEvents_SinkHelper()	
        { 
            m_dwCookie = 0; 
            m_ClickDelegate = null;
            m_CollapseDelegate = null;
            m_DblClickDelegate = null;
            m_PictureClickDelegate = null;
            m_PictureDblClickDelegate = null;
            m_ExpandDelegate = null;
            m_KeyDownDelegate = null;
            m_KeyPressDelegate = null;
            m_KeyUpDelegate = null;
            m_MouseDownDelegate = null;
            m_MouseMoveDelegate = null;
            m_MouseUpDelegate = null;
		}
		#endregion
    }
    #endregion

	sealed internal partial class OutlineEvents_EventProvider : MSOutl.OutlineEvents_Event, IDisposable
	{
        /// <summary>
        /// Source object given to the constructor. Init queries it for the connection point each
        /// time m_ConnectionPoint is null.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Sink helpers currently Advised, in the order they were added. It is null before the
        /// first add and again after the last remove, which is why remove_ methods test it first.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point shared by all helpers. It is set and cleared together with
        /// m_aEventSinkHelpers, and its null state is what makes add_ methods call Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        #region IConnectionPoint Helper Methods

        /// <summary>
        /// Looks up the connection point for the event interface and starts an empty helper list.
        /// It is only called from add_ methods, with the provider already locked, whenever no
        /// connection point is held.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pOutlineEventsConnectionPoint = null;
            // Interface ID requested from the container, built from a fixed 16-byte array;
            // FindConnectionPoint takes it by ref.
            Guid outlineEventsGuid = new Guid(new byte[] { 0xad, 0x78, 0xec, 0x5f, 0x49, 0xbe, 0x1a, 0x10, 0x94, 0x7b, 0x0, 0xdd, 0x1, 0xf, 0x7b, 0x46 });		
            // Any exception here leaves through the calling add_ method, whose finally still
            // releases the lock. m_ConnectionPoint stays null, so the next add tries Init again.
            m_ConnectionPointContainer.FindConnectionPoint(ref outlineEventsGuid, out pOutlineEventsConnectionPoint);
            m_ConnectionPoint = (System.Runtime.InteropServices.ComTypes.IConnectionPoint)pOutlineEventsConnectionPoint;
            // A new list each time Init runs, replacing any earlier one.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        #endregion

        #region Connect/Disconnect/Dispose Methods

        /// <summary>
        /// Adds a Click handler: it ensures a connection point exists, Advises a fresh sink and
        /// records it. Adding the same delegate twice creates two sinks, so Click then runs it
        /// twice per event.
        /// </summary>
        public void add_Click(MSOutl.OutlineEvents_ClickEventHandler handler)
        {
            // Locks on the provider itself so that Init, Advise and the list update cannot
            // interleave with another add_ or remove_ call.
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    // The first add, or the first one after all handlers were removed, looks up
                    // the connection point here.
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // Advise hands the sink to the COM source, which calls its methods from then on.
                // The cookie identifies this registration for Unadvise.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Set after Advise; until this line runs, Click on this sink sees a null delegate
                // and does nothing.
                sinkHelper.m_ClickDelegate = handler;
                // If Advise threw, this line is not reached and the helper is not tracked; the
                // finally below still unlocks.
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes one registration of an equal Click handler. If none matches, or nothing was ever
        /// added, it does nothing.
        /// </summary>
        public void remove_Click(MSOutl.OutlineEvents_ClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                // Null before any add and after the last removal, so removing at those times is a
                // no-op.
                if (m_aEventSinkHelpers != null)
                {
                    // count is the size before removal. The loop breaks right after a removal, so
                    // this value never indexes past the shortened list.
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        // Delegate Equals compares target and method, so a new delegate built from
                        // the same method and object still matches. Helpers made for other events
                        // have a null field here and are skipped, and a null handler never
                        // matches.
                        if (sinkHelper.m_ClickDelegate != null && sinkHelper.m_ClickDelegate.Equals(handler))
                        {
                            // The helper leaves the list before Unadvise runs, so it is untracked
                            // even if Unadvise throws.
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count was the size before this removal, so count <= 1 means the list
                            // is now empty. With one helper, count is 1 and the connection is
                            // released; with three, two remain and it is kept.
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                // Clearing both fields makes the next add_ call run Init again and
                                // build a fresh list.
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Only the first matching helper is removed; if the same handler was
                            // added twice, one registration remains.
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same steps as add_Click, with the handler stored in the Collapse slot.
        /// </summary>
        public void add_Collapse(MSOutl.OutlineEvents_CollapseEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // The connection point, not the list, is what decides whether setup is needed.
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // A failure in Advise propagates to the caller after the finally releases the
                // lock.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Collapse events that arrive before this assignment find the slot null and are
                // dropped by this sink.
                sinkHelper.m_CollapseDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same search as remove_Click, but it matches only helpers whose Collapse slot holds an
        /// equal delegate.
        /// </summary>
        public void remove_Collapse(MSOutl.OutlineEvents_CollapseEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_CollapseDelegate != null && sinkHelper.m_CollapseDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: if helpers are [Click sink, Collapse sink], count is 2, so
                            // removing the Collapse sink keeps the connection point for the Click
                            // sink.
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a DblClick handler through its own sink and cookie, separate from any Click
        /// registration on the same source.
        /// </summary>
        public void add_DblClick(MSOutl.OutlineEvents_DblClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // Every sink on this connection point receives every event; this one will forward
                // only DblClick.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_DblClickDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first sink whose DblClick delegate equals handler.
        /// </summary>
        public void remove_DblClick(MSOutl.OutlineEvents_DblClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_DblClickDelegate != null && sinkHelper.m_DblClickDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            // Unadvise uses the cookie that add_DblClick stored on this same
                            // helper.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a PictureClick handler, which will receive listIndex by ref.
        /// </summary>
        public void add_PictureClick(MSOutl.OutlineEvents_PictureClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // cookie is an out value filled by Advise. It is copied into the sink before the
                // sink is listed, so a later remove can always Unadvise it.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_PictureClickDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Searches in add order, so with two equal handlers the earlier registration is removed.
        /// </summary>
        public void remove_PictureClick(MSOutl.OutlineEvents_PictureClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_PictureClickDelegate != null && sinkHelper.m_PictureClickDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            // Unadvise tells the source to stop calling this sink.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Like the other add_ methods, it holds the lock across Init and Advise, so two first adds
        /// cannot both run Init.
        /// </summary>
        public void add_PictureDblClick(MSOutl.OutlineEvents_PictureDblClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only this slot is set; the other eleven stay null from the constructor.
                sinkHelper.m_PictureDblClickDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first PictureDblClick registration equal to handler; unmatched calls change
        /// nothing.
        /// </summary>
        public void remove_PictureDblClick(MSOutl.OutlineEvents_PictureDblClickEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        // The null test guards the Equals call, since helpers made for other
                        // events leave this slot empty.
                        if (sinkHelper.m_PictureDblClickDelegate != null && sinkHelper.m_PictureDblClickDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Stores the handler in a sink's Expand slot; the source calls Expand with listIndex by
        /// ref.
        /// </summary>
        public void add_Expand(MSOutl.OutlineEvents_ExpandEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // One Advise per handler, so the source keeps one cookie per added handler.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ExpandDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first Expand registration equal to handler.
        /// </summary>
        public void remove_Expand(MSOutl.OutlineEvents_ExpandEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_ExpandDelegate != null && sinkHelper.m_ExpandDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulling the list also makes later remove_ calls return at once
                                // until a handler is added again.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a KeyDown handler; keyCode and shift reach it by value.
        /// </summary>
        public void add_KeyDown(MSOutl.OutlineEvents_KeyDownEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Stored after the cookie, following the same order as every add_ method.
                sinkHelper.m_KeyDownDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first KeyDown registration equal to handler.
        /// </summary>
        public void remove_KeyDown(MSOutl.OutlineEvents_KeyDownEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_KeyDownDelegate != null && sinkHelper.m_KeyDownDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            // After Unadvise the source stops calling this sink, and it is no
                            // longer referenced from the list.
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a KeyPress handler; the handler gets keyAscii by ref and may replace it.
        /// </summary>
        public void add_KeyPress(MSOutl.OutlineEvents_KeyPressEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Assigned after Advise has succeeded, so a failed Advise leaves no
                // half-registered helper in the list.
                sinkHelper.m_KeyPressDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first KeyPress registration equal to handler.
        /// </summary>
        public void remove_KeyPress(MSOutl.OutlineEvents_KeyPressEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_KeyPressDelegate != null && sinkHelper.m_KeyPressDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Example: with a single KeyPress sink, count is 1 and index 0
                            // matches, so the list becomes empty and the connection point is
                            // released.
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a KeyUp handler through a new sink, with keyCode and shift passed by value.
        /// </summary>
        public void add_KeyUp(MSOutl.OutlineEvents_KeyUpEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_KeyUpDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first KeyUp registration equal to handler; without a match the connection
        /// point is left as it is.
        /// </summary>
        public void remove_KeyUp(MSOutl.OutlineEvents_KeyUpEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_KeyUpDelegate != null && sinkHelper.m_KeyUpDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a MouseDown handler, which receives button, shift, x and y.
        /// </summary>
        public void add_MouseDown(MSOutl.OutlineEvents_MouseDownEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The slot that MouseDown on the sink checks before forwarding.
                sinkHelper.m_MouseDownDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first MouseDown registration equal to handler.
        /// </summary>
        public void remove_MouseDown(MSOutl.OutlineEvents_MouseDownEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_MouseDownDelegate != null && sinkHelper.m_MouseDownDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // Releasing happens only when this removal emptied the list; otherwise
                            // other sinks still need the connection point.
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a MouseMove handler through its own sink and cookie.
        /// </summary>
        public void add_MouseMove(MSOutl.OutlineEvents_MouseMoveEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                // Advise can run again here after a full release, because Init has just re-found
                // the connection point.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_MouseMoveDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first MouseMove registration equal to handler.
        /// </summary>
        public void remove_MouseMove(MSOutl.OutlineEvents_MouseMoveEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_MouseMoveDelegate != null && sinkHelper.m_MouseMoveDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Registers a MouseUp handler, which receives button, shift, x and y by value.
        /// </summary>
        public void add_MouseUp(MSOutl.OutlineEvents_MouseUpEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                { 
                    Init(); 
                }
                MSOutl.OutlineEvents_SinkHelper sinkHelper = new OutlineEvents_SinkHelper();

                int cookie;
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_MouseUpDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes the first MouseUp registration equal to handler.
        /// </summary>
        public void remove_MouseUp(MSOutl.OutlineEvents_MouseUpEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try
            {                
                if (m_aEventSinkHelpers != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int index = 0; index < count; index++)
                    {
                        MSOutl.OutlineEvents_SinkHelper sinkHelper = (MSOutl.OutlineEvents_SinkHelper)m_aEventSinkHelpers[index];
                        if (sinkHelper.m_MouseUpDelegate != null && sinkHelper.m_MouseUpDelegate.Equals(handler))
                        {
                            m_aEventSinkHelpers.RemoveAt(index); 
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count <= 1)
                            {
                                // If this is the last event handler, release the connection point...
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // From here the provider is back in its freshly constructed state,
                                // apart from the container it keeps.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// The cast throws InvalidCastException if the object does not implement
        /// IConnectionPointContainer. No connection point is looked up until the first add_ call.
        /// </summary>
        public OutlineEvents_EventProvider(object ConnectionPointContainerObject)	
		{
			m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) ConnectionPointContainerObject; 

		}

		/// <summary>
		/// Runs Finalize directly and then calls GC.SuppressFinalize, so the garbage collector does
		/// not call it a second time.
		/// </summary>
		public void Dispose() 
		{ 
			Finalize(); 
            GC.SuppressFinalize(this); 
		}

        #endregion
	}
}
