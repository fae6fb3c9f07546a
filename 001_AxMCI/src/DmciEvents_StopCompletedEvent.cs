/*
 * StopCompleted's error code; the multicaster returns whatever handlers leave in it.
 */
namespace AxMCI 
{
	public class DmciEvents_StopCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_StopCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
