/*
 * Keeps the subscriber lists for seven server notifications: connected, disconnected, order
 * placed, position updated, data-field changes, account updated and server alert. It also holds
 * the protected Handle methods that raise them. Each event keeps its handlers in a private backing
 * field that its add and remove accessors replace through a lock-free compare-and-swap loop.
 * Concurrent subscribe and unsubscribe calls therefore never lose an update. The callback methods
 * in the other part of the class either call a Handle method directly or post the matching
 * protected delegate to the UI thread, and the Handle methods invoke the backing fields.
 */
using System;
using System.Collections.Generic;
using TELDAREL;

namespace OmniVest
{
	public abstract partial class OmniVestServerCallback : IOmniVestServerCallback
	{
		#region Members
		/// <summary>
		/// Private backing fields for the events; null means no subscriber. Each holds an immutable
		/// multicast delegate that the accessors replace rather than edit.
		/// </summary>
		private DisconnectedDelegate m_disconnectedEvent;
		private ConnectedDelegate m_connectedEvent;
		private OrderPlacedDelegate m_orderPlacedEvent;
		private PositionUpdatedDelegate m_positionUpdatedEvent;
		private DataFieldsChangedDelegate m_dataFieldsChangedEvent;
		private AccountUpdatedDelegate m_accountUpdatedEvent;
		private ServerAlertDelegate m_serverAlertEvent;
		/// <summary>
		/// What the callback methods pass to BeginInvoke when called off the UI thread; protected
		/// so a derived class can point each one at the matching Handle method.
		/// </summary>
		protected DisconnectedDelegate	m_delegateDisconnected;
		protected ConnectedDelegate		m_delegateConnected;
		protected OrderPlacedDelegate	m_delegateOrderPlaced;
		protected PositionUpdatedDelegate m_delegatePositionUpdated;
		protected DataFieldsChangedDelegate m_delegateDataFieldsChanged;
		protected AccountUpdatedDelegate m_delegateAccountUpdated;
		protected ServerAlertDelegate m_delegateServerAlert;
		#endregion

		#region Delegates
		/// <summary>
		/// manualReconnect is forwarded to subscribers unchanged; nothing here interprets it.
		/// </summary>
		public delegate void DisconnectedDelegate(string reason, bool manualReconnect);
		public delegate void ConnectedDelegate();
		public delegate void OrderPlacedDelegate(OrderInfo orderInfo);
		public delegate void PositionUpdatedDelegate(PositionInfo positionInfo);
		public delegate void DataFieldsChangedDelegate(List<SymbolDataFieldUpdates> updates);
		public delegate void AccountUpdatedDelegate(AccountInfo accountInfo);
		/// <summary>
		/// subject and body are forwarded as received from the caller.
		/// </summary>
		public delegate void ServerAlertDelegate(string subject, string body);
		#endregion
		#region Events
		public event DisconnectedDelegate UserDisconnectedEvent
		{
			// Subscribe without a lock: take a snapshot of the list, combine value into a new
			// delegate, and install it only if the field still equals the snapshot. Combining with
			// a null snapshot simply yields value, so the first subscriber becomes the whole list.
			add
			{
				DisconnectedDelegate old_eventHandler;
				DisconnectedDelegate work_eventHandler = m_disconnectedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					DisconnectedDelegate new_eventHandler = (DisconnectedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					// CompareExchange returns the field's prior contents. If another thread
					// changed the field first, that differs from old_eventHandler and the loop
					// retries with the fresher list. The object casts force a reference
					// comparison, since delegate == compares invocation lists.
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_disconnectedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			// Unsubscribe with the same retry loop: Delegate.Remove takes out the last occurrence
			// of value, leaves the list unchanged if value is not in it, and yields null once the
			// final handler is removed.
			remove
			{
				DisconnectedDelegate old_eventHandler;
				DisconnectedDelegate work_eventHandler = m_disconnectedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					DisconnectedDelegate new_eventHandler = (DisconnectedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_disconnectedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap add and remove as UserDisconnectedEvent, applied to
		/// m_connectedEvent.
		/// </summary>
		public event ConnectedDelegate UserConnectedEvent
		{
			add
			{
				ConnectedDelegate old_eventHandler;
				ConnectedDelegate work_eventHandler = m_connectedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					ConnectedDelegate new_eventHandler = (ConnectedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_connectedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				ConnectedDelegate old_eventHandler;
				ConnectedDelegate work_eventHandler = m_connectedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					ConnectedDelegate new_eventHandler = (ConnectedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_connectedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap pattern, applied to m_orderPlacedEvent.
		/// </summary>
		public event OrderPlacedDelegate OrderPlacedEvent
		{
			add
			{
				OrderPlacedDelegate old_eventHandler;
				OrderPlacedDelegate work_eventHandler = m_orderPlacedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					OrderPlacedDelegate new_eventHandler = (OrderPlacedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_orderPlacedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				OrderPlacedDelegate old_eventHandler;
				OrderPlacedDelegate work_eventHandler = m_orderPlacedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					OrderPlacedDelegate new_eventHandler = (OrderPlacedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_orderPlacedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap pattern, applied to m_positionUpdatedEvent.
		/// </summary>
		public event PositionUpdatedDelegate PositionUpdatedEvent
		{
			add
			{
				PositionUpdatedDelegate old_eventHandler;
				PositionUpdatedDelegate work_eventHandler = m_positionUpdatedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					PositionUpdatedDelegate new_eventHandler = (PositionUpdatedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_positionUpdatedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				PositionUpdatedDelegate old_eventHandler;
				PositionUpdatedDelegate work_eventHandler = m_positionUpdatedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					PositionUpdatedDelegate new_eventHandler = (PositionUpdatedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_positionUpdatedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap pattern, applied to m_dataFieldsChangedEvent.
		/// </summary>
		public event DataFieldsChangedDelegate DataFieldsChangedEvent
		{
			add
			{
				DataFieldsChangedDelegate old_eventHandler;
				DataFieldsChangedDelegate work_eventHandler = m_dataFieldsChangedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					DataFieldsChangedDelegate new_eventHandler = (DataFieldsChangedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_dataFieldsChangedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				DataFieldsChangedDelegate old_eventHandler;
				DataFieldsChangedDelegate work_eventHandler = m_dataFieldsChangedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					DataFieldsChangedDelegate new_eventHandler = (DataFieldsChangedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_dataFieldsChangedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap pattern, applied to m_accountUpdatedEvent.
		/// </summary>
		public event AccountUpdatedDelegate AccountUpdatedEvent
		{
			add
			{
				AccountUpdatedDelegate old_eventHandler;
				AccountUpdatedDelegate work_eventHandler = m_accountUpdatedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					AccountUpdatedDelegate new_eventHandler = (AccountUpdatedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_accountUpdatedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				AccountUpdatedDelegate old_eventHandler;
				AccountUpdatedDelegate work_eventHandler = m_accountUpdatedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					AccountUpdatedDelegate new_eventHandler = (AccountUpdatedDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_accountUpdatedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}

		/// <summary>
		/// Same compare-and-swap pattern, applied to m_serverAlertEvent.
		/// </summary>
		public event ServerAlertDelegate ServerAlertEvent
		{
			add
			{
				ServerAlertDelegate old_eventHandler;
				ServerAlertDelegate work_eventHandler = m_serverAlertEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					ServerAlertDelegate new_eventHandler = (ServerAlertDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_serverAlertEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			remove
			{
				ServerAlertDelegate old_eventHandler;
				ServerAlertDelegate work_eventHandler = m_serverAlertEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					ServerAlertDelegate new_eventHandler = (ServerAlertDelegate)System.Delegate.Remove(
						old_eventHandler, value);
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_serverAlertEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
		}
		#endregion
		#region Invoke the event
		// Invoke the events
		protected void HandleConnected()
		{
			// Raises the event only when at least one handler is subscribed. Handlers run
			// synchronously on the current thread in subscription order, and the first exception
			// stops the remaining handlers and propagates to the caller.
			if(m_connectedEvent != null)
			{
				m_connectedEvent();
			}
		}

		protected void HandleDisconnected(string reason, bool manualReconnect)
		{
			if(m_disconnectedEvent != null)
			{
				m_disconnectedEvent(reason, manualReconnect);
			}
		}

		protected void HandleOrderPlaced(OrderInfo orderInfo)
		{
			if(m_orderPlacedEvent != null)
			{
				m_orderPlacedEvent(orderInfo);
			}
		}

		protected void HandlePositionUpdated(PositionInfo positionInfo)
		{
			if(m_positionUpdatedEvent != null)
			{
				m_positionUpdatedEvent(positionInfo);
			}
		}

		protected void HandleDataFieldsChanged(List<SymbolDataFieldUpdates> updates)
		{
			if(m_dataFieldsChangedEvent != null)
			{
				m_dataFieldsChangedEvent(updates);
			}
		}
		/// <summary>
		/// Raises AccountUpdatedEvent, with the same null check and synchronous invocation as the
		/// other Handle methods.
		/// </summary>
		protected void HandleAccountUpdated(AccountInfo accountInfo)
		{
			if(m_accountUpdatedEvent != null)
			{
				m_accountUpdatedEvent(accountInfo);
			}
		}

		protected void HandleServerAlert(string subject, string body)
		{
			// With two subscribers A then B, A runs first; if A throws, B is skipped.
			if(m_serverAlertEvent != null)
			{
				m_serverAlertEvent(subject, body);
			}
		}
		#endregion
	}
}
