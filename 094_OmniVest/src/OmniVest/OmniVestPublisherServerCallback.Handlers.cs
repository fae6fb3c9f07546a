/*
 * Keeps the subscriber lists for five server notifications (connected, disconnected, order placed,
 * position updated and data-field changes) and the protected Handle methods that raise them. Each
 * public event keeps its handlers in a private backing field. Its add and remove accessors change
 * that field with a compare-and-swap retry loop, so subscribe and unsubscribe calls racing on
 * different threads cannot overwrite each other. The callback methods in the other part of the
 * class either call a Handle method directly or post a protected delegate field to the UI thread.
 * The Handle methods read the private backing fields, so the handlers added through the events are
 * the ones that run.
 */
using System;
using System.Collections.Generic;
using TELDAREL;

namespace OmniVest
{
	public abstract partial class OmniVestPublisherServerCallback : IOmniVestPublisherServerCallback
	{
		#region Members
		/// <summary>
		/// Backing fields for the public events below; null means no subscriber, and each holds an
		/// immutable multicast delegate that the accessors replace as a whole rather than modify.
		/// </summary>
		private DisconnectedDelegate m_disconnectedEvent;
		private ConnectedDelegate m_connectedEvent;
		private OrderPlacedDelegate m_orderPlacedEvent;
		private PositionUpdatedDelegate m_positionUpdatedEvent;
		private DataFieldsChangedDelegate m_dataFieldsChangedEvent;
		/// <summary>
		/// Delegates the callback methods hand to BeginInvoke when they are called off the UI
		/// thread; they are protected, so a derived class can point them at the matching Handle
		/// method.
		/// </summary>
		protected DisconnectedDelegate	m_delegateDisconnected;
		protected ConnectedDelegate		m_delegateConnected;
		protected OrderPlacedDelegate	m_delegateOrderPlaced;
		protected PositionUpdatedDelegate m_delegatePositionUpdated;
		protected DataFieldsChangedDelegate m_delegateDataFieldsChanged;
		#endregion

		#region Delegates
		/// <summary>
		/// manualReconnect is passed through to subscribers unchanged; this class attaches no
		/// meaning to it.
		/// </summary>
		public delegate void DisconnectedDelegate(string reason, bool manualReconnect);
		public delegate void ConnectedDelegate();
		public delegate void OrderPlacedDelegate(OrderInfo orderInfo);
		public delegate void PositionUpdatedDelegate(PositionInfo positionInfo);
		public delegate void DataFieldsChangedDelegate(List<SymbolDataFieldUpdates> updates);
		#endregion
		#region Events
		public event DisconnectedDelegate UserDisconnectedEvent
		{
			// Lock-free subscribe: read the current list, build a new combined delegate, and
			// publish it only if the field still holds the list that was read. Delegate.Combine
			// with a null list returns the new handler itself, so the first subscriber becomes the
			// whole list.
			add
			{
				DisconnectedDelegate old_eventHandler;
				DisconnectedDelegate work_eventHandler = m_disconnectedEvent;
				do
				{
					old_eventHandler = work_eventHandler;
					DisconnectedDelegate new_eventHandler = (DisconnectedDelegate)System.Delegate.Combine(
						old_eventHandler, value);
					// CompareExchange returns what the field held before the call; if another
					// thread swapped in a new list meanwhile, that value differs from
					// old_eventHandler and the loop retries on it. The object casts compare
					// references, because delegate == compares invocation lists and could match a
					// different but equal list.
					work_eventHandler = System.Threading.Interlocked.CompareExchange(
						ref m_disconnectedEvent, new_eventHandler, old_eventHandler);
				} while ((object)work_eventHandler != (object)old_eventHandler);
			}
			// Same retry loop for unsubscribing; Delegate.Remove drops the last matching
			// occurrence of value, returns the list unchanged if value is absent, and returns null
			// when the last handler goes.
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
		/// Same compare-and-swap add and remove pattern as UserDisconnectedEvent, applied to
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
		#endregion
		#region Invoke the event
		// Invoke the events
		protected void HandleConnected()
		{
			// Skips the call when nobody has subscribed. Handlers run synchronously on the calling
			// thread in subscription order, and an exception from one stops the rest and goes back
			// to the caller.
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
		#endregion
	}
}
