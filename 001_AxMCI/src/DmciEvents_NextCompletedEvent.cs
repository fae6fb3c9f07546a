/*
 * NextCompleted's error code; the multicaster copies it back once handlers return.
 */
namespace AxMCI 
{
	public class DmciEvents_NextCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_NextCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
