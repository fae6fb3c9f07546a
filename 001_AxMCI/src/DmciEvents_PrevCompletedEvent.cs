/*
 * Error code for PrevCompleted; handler edits flow back through the caller's argument.
 */
namespace AxMCI 
{
	public class DmciEvents_PrevCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_PrevCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
	}
}
