/*
 * Effect and default-cursor flag for OLEGiveFeedback; both are copied back after handlers run.
 */
namespace AxMCI 
{
	public class DmciEvents_OLEGiveFeedbackEvent 
	{
		public int effect;
		public bool defaultCursors;

		public DmciEvents_OLEGiveFeedbackEvent(int effect, bool defaultCursors) 
		{
			this.effect = effect;
			this.defaultCursors = defaultCursors;
		}
	}
}
