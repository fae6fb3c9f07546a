/*
 * Error code for PauseCompleted, copied back to the caller after handlers run.
 */
namespace AxMCI 
{
	public class DmciEvents_PauseCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_PauseCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
