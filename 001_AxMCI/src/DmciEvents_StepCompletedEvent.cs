/*
 * Error code for StepCompleted, written back to the caller after handlers finish.
 */
namespace AxMCI 
{
	public class DmciEvents_StepCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_StepCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
