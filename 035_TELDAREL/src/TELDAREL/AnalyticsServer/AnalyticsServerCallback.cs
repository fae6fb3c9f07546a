/*
 * Receives the server's callbacks for AnalyticsAPI and turns connection changes into
 * UserConnectedEvent and UserDisconnectedEvent. UserConnected and UserDisconnected update
 * mbConnected and then post the matching delegate through m_threadSync, so handlers run on the
 * thread that created that control. HeartBeat only records when the server was last heard from.
 * The delegates and the control are set by AnalyticsAPI.Initialize, which must run before any
 * callback arrives.
 */
using System;
using System.Windows.Forms;
using ZenveLor;

namespace TELDAREL.AnalyticsServer
{
    public abstract class AnalyticsServerCallback : IAnalyticsServerCallback
    {
        public delegate void ConnectedDelegate();
        public delegate void DisconnectedDelegate(string reason, bool manualReconnect);

        /// <summary>
        /// Private backing events; the public wrappers below only forward add and remove.
        /// </summary>
        private event DisconnectedDelegate m_eventUserDisconnected;
        private event ConnectedDelegate m_eventUserConnected;

        public event DisconnectedDelegate UserDisconnectedEvent
        {
            add { m_eventUserDisconnected += value; }
            remove { m_eventUserDisconnected -= value; }
        }

        public event ConnectedDelegate UserConnectedEvent
        {
            add { m_eventUserConnected += value; }
            remove { m_eventUserConnected -= value; }
        }

        protected void HandleConnected()
        {
            if (m_eventUserConnected != null)
                m_eventUserConnected();
        }

        protected void HandleDisconnected(string reason, bool manualReconnect)
        {
            if (m_eventUserDisconnected != null)
                m_eventUserDisconnected(reason, manualReconnect);
        }

        #region Callback
        public void UserConnected()
        {
            try
            {
                // Set before dispatch, so Connected is already true while the handlers are still
                // queued.
                mbConnected = true;

                // BeginInvoke queues the handler on the control's thread and returns without
                // waiting. It works only once Initialize has created m_threadSync and its handle;
                // before that, the failure is caught and logged.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateConnected);
                else
                    HandleConnected();
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public void UserDisconnected(string reason, bool manualReconnect)
        {
            try
            {
                modOTError.Log("Disconnected from server: " + reason);
                mbConnected = false;

                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateDisconnected, new object[] { reason, manualReconnect });
                else
                    HandleDisconnected(reason, manualReconnect);
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public void HeartBeat(DateTime serverLocalTime, DateTime serverMarketTime)
        {
            try
            {
                // Records the local receive time; the server's own times are not stored.
                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }
        #endregion Callback

        #region Connection State Members
        protected DisconnectedDelegate m_delegateDisconnected;

        protected ConnectedDelegate m_delegateConnected;

        protected bool mbConnected;

        protected UserControl m_threadSync;
        #endregion Connection State Members

        /// <summary>
        /// Stays MinValue until the first HeartBeat arrives.
        /// </summary>
        protected DateTime m_lastConnectionActivityTime = DateTime.MinValue;

        #region Initialize & Termination
        protected AnalyticsServerCallback()
        {
        }
        #endregion Initialize & Termination
    }
}
