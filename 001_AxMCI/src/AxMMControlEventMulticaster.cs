namespace AxMCI 
{
    using System;
using MCI;

	/// <summary>
	/// Handles event multicasting for MMControl.
	/// </summary>
	public class AxMMControlEventMulticaster : MCI.DmciEvents 
	{
		/// <summary>
		/// The wrapper that raises every managed event. It is set once in the constructor, and
		/// every callback dereferences it, so it must be non-null before the control fires
		/// anything.
		/// </summary>
		AxMMControl parent = null;

		public AxMMControlEventMulticaster(AxMMControl parent) 
		{
			this.parent = parent;
		}

#region AxControl Event Wrappers

		/// <summary>
		/// Each ref-parameter callback follows the same pattern: copy the arguments into an event
		/// object, raise the event synchronously, then write every field back into the ref
		/// parameters. Without the write-back, changes made by handlers would never reach the
		/// control.
		/// </summary>
		public virtual void OLEDragDrop(ref DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y) 
		{
			// Create the event
			DmciEvents_OLEDragDropEvent e = new DmciEvents_OLEDragDropEvent(data, effect, button, shift, x, y);

			// Invoke the event
			parent.RaiseOnOLEDragDrop(parent, e);
			// The write-back has to come after the raise call; if it ran earlier, the original
			// values would go back unchanged. If a handler throws, the write-back is skipped and
			// the exception leaves this method.
			data = e.data;
			effect = e.effect;
			button = e.button;
			shift = e.shift;
			x = e.x;
			y = e.y;
		}
		
		/// <summary>
		/// Same pattern as OLEDragOver plus state; all seven values are copied back after the
		/// handlers run.
		/// </summary>
		public virtual void OLEDragOver(ref DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y, ref short state) 
		{
			// Create the event
			DmciEvents_OLEDragOverEvent e = new DmciEvents_OLEDragOverEvent(data, effect, button, shift, x, y, state);

			// Invoke the event
			parent.RaiseOnOLEDragOver(parent, e);
			// A handler can change effect, for example, and the control receives the new value
			// here.
			data = e.data;
			effect = e.effect;
			button = e.button;
			shift = e.shift;
			x = e.x;
			y = e.y;
			state = e.state;
		}
		
		/// <summary>
		/// Only effect comes back from this callback.
		/// </summary>
		public virtual void OLECompleteDrag(ref int effect) 
		{
			// Create the event
			DmciEvents_OLECompleteDragEvent e = new DmciEvents_OLECompleteDragEvent(effect);

			// Invoke the event
			parent.RaiseOnOLECompleteDrag(parent, e);
			effect = e.effect;
		}
		
		public virtual void OLESetData(ref DataObject data, ref short dataFormat) 
		{
			// Create the event
			DmciEvents_OLESetDataEvent e = new DmciEvents_OLESetDataEvent(data, dataFormat);

			// Invoke the event
			parent.RaiseOnOLESetData(parent, e);
			data = e.data;
			dataFormat = e.dataFormat;
		}
		
		/// <summary>
		/// Both effect and defaultCursors may be changed by handlers and are returned together.
		/// </summary>
		public virtual void OLEGiveFeedback(ref int effect, ref bool defaultCursors) 
		{
			// Create the event
			DmciEvents_OLEGiveFeedbackEvent e = new DmciEvents_OLEGiveFeedbackEvent(effect, defaultCursors);

			// Invoke the event
			parent.RaiseOnOLEGiveFeedback(parent, e);
			effect = e.effect;
			defaultCursors = e.defaultCursors;
		}
		
		/// <summary>
		/// A handler may replace data with another object; that reference goes back to the control.
		/// </summary>
		public virtual void OLEStartDrag(ref DataObject data, ref int allowedEffects) 
		{
			// Create the event
			DmciEvents_OLEStartDragEvent e = new DmciEvents_OLEStartDragEvent(data, allowedEffects);

			// Invoke the event
			parent.RaiseOnOLEStartDrag(parent, e);
			data = e.data;
			allowedEffects = e.allowedEffects;
		}
		
#endregion

		
#region Native Control Event Wrappers
		
		/// <summary>
		/// Completion callbacks pass errorcode by ref, so a handler can change it, and the changed
		/// value is copied back.
		/// </summary>
		public virtual void PrevCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_PrevCompletedEvent e = new DmciEvents_PrevCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnPrevCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void EjectCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_EjectCompletedEvent e = new DmciEvents_EjectCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnEjectCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void RecordCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_RecordCompletedEvent e = new DmciEvents_RecordCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnRecordCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void StopCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_StopCompletedEvent e = new DmciEvents_StopCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnStopCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void StepCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_StepCompletedEvent e = new DmciEvents_StepCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnStepCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void BackCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_BackCompletedEvent e = new DmciEvents_BackCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnBackCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void PauseCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_PauseCompletedEvent e = new DmciEvents_PauseCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnPauseCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void PlayCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_PlayCompletedEvent e = new DmciEvents_PlayCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnPlayCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		public virtual void NextCompleted(ref int errorcode) 
		{
			// Create the event
			DmciEvents_NextCompletedEvent e = new DmciEvents_NextCompletedEvent(errorcode);

			// Invoke the event
			parent.RaiseOnNextCompleted(parent, e);
			errorcode = e.errorcode;
		}
		
		/// <summary>
		/// StatusUpdate and the focus callbacks take no arguments, so a fresh empty EventArgs is
		/// raised and nothing is written back.
		/// </summary>
		public virtual void StatusUpdate() 
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnStatusUpdate(parent, e);
		}
		
		public virtual void EjectLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnEjectLostFocus(parent, e);
		}
		
		public virtual void EjectGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnEjectGotFocus(parent, e);
		}
		
		public virtual void RecordLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnRecordLostFocus(parent, e);
		}
		
		public virtual void RecordGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnRecordGotFocus(parent, e);
		}
		
		public virtual void StopGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnStopGotFocus(parent, e);
		}
		
		public virtual void StopLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnStopLostFocus(parent, e);
		}
		
		public virtual void StepLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnStepLostFocus(parent, e);
		}
		
		public virtual void StepGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnStepGotFocus(parent, e);
		}
		
		public virtual void BackLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnBackLostFocus(parent, e);
		}
		
		public virtual void BackGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnBackGotFocus(parent, e);
		}
		
		public virtual void PauseLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPauseLostFocus(parent, e);
		}
		
		public virtual void PauseGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPauseGotFocus(parent, e);
		}
		
		public virtual void PlayLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPlayLostFocus(parent, e);
		}
		
		public virtual void PlayGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPlayGotFocus(parent, e);
		}
		
		public virtual void NextLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnNextLostFocus(parent, e);
		}
		
		public virtual void NextGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnNextGotFocus(parent, e);
		}
		
		public virtual void PrevLostFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPrevLostFocus(parent, e);
		}
		
		public virtual void PrevGotFocus()
		{
			// Create the event
			System.EventArgs e = new System.EventArgs();

			// Invoke the event
			parent.RaiseOnPrevGotFocus(parent, e);
		}
		
		/// <summary>
		/// Click callbacks return cancel to the control; handlers set it through e.cancel. Eight
		/// identical methods follow, one per button.
		/// </summary>
		public virtual void EjectClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_EjectClickEvent e = new DmciEvents_EjectClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnEjectClick(parent, e);
			// This assignment is the only way a handler's cancel value reaches the control.
			cancel = e.cancel;
		}
		
		public virtual void RecordClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_RecordClickEvent e = new DmciEvents_RecordClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnRecordClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void StopClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_StopClickEvent e = new DmciEvents_StopClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnStopClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void StepClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_StepClickEvent e = new DmciEvents_StepClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnStepClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void PauseClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_PauseClickEvent e = new DmciEvents_PauseClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnPauseClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void PlayClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_PlayClickEvent e = new DmciEvents_PlayClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnPlayClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void NextClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_NextClickEvent e = new DmciEvents_NextClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnNextClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void PrevClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_PrevClickEvent e = new DmciEvents_PrevClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnPrevClick(parent, e);
			cancel = e.cancel;
		}
		
		public virtual void BackClick(ref short cancel) 
		{
			// Create the event
			DmciEvents_BackClickEvent e = new DmciEvents_BackClickEvent(cancel);

			// Invoke the event
			parent.RaiseOnBackClick(parent, e);
			cancel = e.cancel;
		}
		
		/// <summary>
		/// Done follows the same ref write-back for notifyCode.
		/// </summary>
		public virtual void Done(ref short notifyCode) 
		{
			// Create the event
			DmciEvents_DoneEvent e = new DmciEvents_DoneEvent(notifyCode);

			// Invoke the event
			parent.RaiseOnDone(parent, e);
			notifyCode = e.notifyCode;
		}
		
#endregion

	}

}
