/*
 * Error code for BackCompleted; any handler edit flows back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_BackCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_BackCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
