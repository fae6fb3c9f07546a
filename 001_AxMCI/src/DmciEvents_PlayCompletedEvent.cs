/*
 * PlayCompleted's error code; the value left by handlers is returned to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_PlayCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_PlayCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
