/*
 * Receives server notifications and forwards each one to the UI thread that owns m_threadSync,
 * either by calling the matching Handle method directly or by queuing the protected delegate with
 * BeginInvoke. Connected and Disconnected set mbConnected before dispatching. Data-field, account
 * and alert callbacks and HeartBeat record m_lastConnectionActivityTime. Each callback catches and
 * logs its own exceptions, so a failure is never returned to the caller.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using ZenveLor;

namespace OmniVest
{
	/// <summary>
	/// OmniVestServerCallback implements the callback operations for the server.
	/// </summary>
	public abstract partial class OmniVestServerCallback : IOmniVestServerCallback
	{
		protected bool mbConnected;
		/// <summary>
		/// Serves only as a thread-marshalling target: InvokeRequired is true when a callback
		/// arrives on a thread other than the one that created this control's handle. If it is
		/// null, every callback throws at that check, the exception is logged, and no handler runs.
		/// </summary>
		protected UserControl m_threadSync;

		/// <summary>
		/// MinValue means no activity has been recorded yet.
		/// </summary>
		protected DateTime m_lastConnectionActivityTime = DateTime.MinValue;
		protected OmniVestServerCallback()
		{
		}
		public void Connected()
		{
			try
			{
				mbConnected = true;
				if(m_threadSync.InvokeRequired)
				{
					// BeginInvoke only queues the call and returns, so handlers run later on the
					// UI thread, and their exceptions escape this catch block.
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
				// Logging happens before dispatch, so the reason is kept even if dispatch throws.
				modOTError.Log("Disconnected from server: " + reason);
				mbConnected = false;
				if(m_threadSync.InvokeRequired)
				{
					// Arguments are matched by position to the delegate's parameters, reason first
					// and then the boxed manualReconnect.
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
				// Stamped once dispatch has been queued or completed; a dispatch exception skips
				// the stamp. OrderPlaced and PositionUpdated do not refresh it.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch(Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void AccountUpdated(AccountInfo accountInfo)
		{
			try
			{
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegateAccountUpdated, new object[]{accountInfo});
				}
				else
				{
					HandleAccountUpdated(accountInfo);
				}
				// Account updates count as connection activity, like data-field changes.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch (Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void ServerAlert(string subject, string body)
		{
			try
			{
				if(m_threadSync.InvokeRequired)
				{
					m_threadSync.BeginInvoke(m_delegateServerAlert, new object[]{subject, body});
				}
				else
				{
					HandleServerAlert(subject, body);
				}
				// Server alerts also count as connection activity.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch (Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}
		}

		public void HeartBeat()
		{
			try
			{
				// A heartbeat carries no payload; it only refreshes the activity time.
				m_lastConnectionActivityTime = DateTime.Now;
			}
			catch (Exception exc)
			{
				modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			}		
		}
	}
}
