/*
 * Receives notifications from the server and forwards each one to the UI thread that owns
 * m_threadSync, either by calling the matching Handle method directly or by queuing the protected
 * delegate through BeginInvoke. Connected and Disconnected also keep mbConnected current.
 * DataFieldsChanged and HeartBeat stamp m_lastConnectionActivityTime. Every callback logs its
 * exceptions instead of rethrowing them, so the caller never sees a failure.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using ZenveLor;

namespace OmniVest
{
	/// <summary>
	/// OmniVestPublisherServerCallback implements the callback operations for the server.
	/// </summary>
	public abstract partial class OmniVestPublisherServerCallback : IOmniVestPublisherServerCallback
	{
		protected bool mbConnected;
		/// <summary>
		/// Used only for thread marshalling: InvokeRequired is true when the callback arrives on a
		/// thread other than the one that created the control's handle. If this is null, each
		/// callback throws at the check, the error is logged, and no handler runs.
		/// </summary>
		protected UserControl m_threadSync;
		/// <summary>
		/// MinValue stands for "no activity seen yet".
		/// </summary>
		protected DateTime m_lastConnectionActivityTime = DateTime.MinValue;
		protected OmniVestPublisherServerCallback()
		{
		}
		public void Connected()
		{
			try
			{
				mbConnected = true;
				if(m_threadSync.InvokeRequired)
				{
					// BeginInvoke queues the call and returns at once, so the handlers run later
					// on the UI thread, and an exception they throw is not caught by this try
					// block.
					m_threadSync.BeginInvoke(m_delegateConnected);
				}
				else
				{
					HandleConnected();
				}
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void Disconnected(string reason, bool manualReconnect)
		{
			try
			{
				// The reason is logged before dispatch, so it is recorded even if dispatch fails.
				modOTError.Log("Disconnected from server: " + reason);
				mbConnected = false;
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegateDisconnected, new object[]{reason, manualReconnect});
				}
				else
				{
					HandleDisconnected(reason, manualReconnect);
				}
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void OrderPlaced(OrderInfo orderInfo)
		{
			try
			{
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegateOrderPlaced, new object[]{orderInfo});
				}
				else
				{
					HandleOrderPlaced(orderInfo);
				}
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void PositionUpdated(PositionInfo positionInfo)
		{
			try
			{
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegatePositionUpdated, new object[]{positionInfo});
				}
				else
				{
					HandlePositionUpdated(positionInfo);
				}
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void DataFieldsChanged(System.Collections.Generic.List<TELDAREL.SymbolDataFieldUpdates> updates)
		{
			try
			{
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegateDataFieldsChanged, new object[]{updates});
				}
				else
				{
					HandleDataFieldsChanged(updates);
				}
				// Stamped after dispatch, even when the handlers were only queued; if dispatch
				// throws, the timestamp is not updated. Among these callbacks, only this one and
				// HeartBeat refresh it.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void HeartBeat()
		{
			try
			{
				// A heartbeat carries no data; its only effect is to refresh the activity time.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch (Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}
	}
}
